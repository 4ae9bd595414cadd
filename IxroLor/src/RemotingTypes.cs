using System;

namespace IxroLor
{
    /// <summary>
    /// Event types a broker server pushes to its remoting clients in a batch update.
    /// </summary>
    public enum fxbEventType
    {
        deal_created = 0,
        spreads = 1,
        message = 2,
        configuration = 3,
        file_data = 4,
        liquidity_providers = 5,
        account_info = 6,
        executions = 7,
        oi = 8,
        oq_cancel = 9,
        be_fix_string = 10
    }

    /// <summary>
    /// One batch update from the server: its type and its text (one or more lines).
    /// </summary>
    [Serializable]
    public class fxbServerEventItem
    {
        public fxbEventType eventType;
        public string strData;

        public fxbServerEventItem()
        {
        }

        public fxbServerEventItem(fxbEventType eventType, string strData)
        {
            this.eventType = eventType;
            this.strData = strData;
        }
    }

    /// <summary>
    /// A client connected to a server over .NET Remoting; disposing it disconnects.
    /// </summary>
    public interface IRemotingClient : IDisposable
    {
    }
}
