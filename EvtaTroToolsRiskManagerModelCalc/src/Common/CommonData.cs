namespace EvtaTro.Tools.Common.Data
{
    /// <summary>A symbol of the header list: its code and the caption rows show as their product.</summary>
    public class SymbolData
    {
        public SymbolData(string symbol, string caption)
        {
            Symbol = symbol;
            Caption = caption;
        }

        public string Symbol { get; private set; }
        public string Caption { get; private set; }
    }
}

namespace EvtaTro.Tools.Common.UI.Data
{
    /// <summary>An entry of a look-up list: the value behind the text shown.</summary>
    public class LookUpEditItem<T>
    {
        public LookUpEditItem(T value)
        {
            Value = value;
        }

        public T Value { get; private set; }
    }
}

namespace EvtaTro.ProTrader.Model.Interfaces
{
    /// <summary>Times the sections of a calculation; the trader service opens the sections.</summary>
    public interface IBenchmarker
    {
    }
}
