using System;
using ElsymLogger;

namespace EvtaTro.Tools.Common.Services.Language
{
    /// <summary>The texts of the user's language.</summary>
    public interface ILanguageService
    {
    }
}

namespace EvtaTro.Tools.Common.Services.FxPricesSettings
{
    /// <summary>The prices settings of one symbol and expiry.</summary>
    public interface IPricesSettingsService
    {
        double GetMinimumSpread();
        DateTime GetExpirationDate();
    }
}

namespace EvtaTro.Tools.Common.Services.Logging
{
    /// <summary>
    /// The tools' log. Entries go to Logger, which writes nothing until the host gives it a file.
    /// </summary>
    public class LoggingService
    {
        private static readonly LoggingService s_Instance = new LoggingService();

        public static LoggingService Instance
        {
            get { return s_Instance; }
        }

        private LoggingService()
        {
            Logger = new GenericLogger(null);
        }

        public GenericLogger Logger { get; set; }

        public void Log(string text)
        {
            Logger.WriteEntry(text, LogLevel.Info);
        }
    }
}
