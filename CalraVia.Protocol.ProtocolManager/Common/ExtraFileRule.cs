using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Common
{
    /// <summary>
    /// What a protocol operation does with one extra (by its dir): on receiving (upload) or on sending
    /// (download, firmware update), with the extras that go with it.
    /// </summary>
    public class ExtraFileRule
    {
        public enum RxActionVal
        {
            Receive = 0,
            Ignore = 1
        }

        public enum TxActionVal
        {
            Send = 0,
            DontSend = 1
        }

        public ExtraFileRule(string dir, RxActionVal rxAction)
        {
            Dir = dir;
            RxAction = rxAction;
            Dependencies = new List<string>();
        }

        public ExtraFileRule(string dir, TxActionVal txAction, bool confDependant)
        {
            Dir = dir;
            TxAction = txAction;
            ConfDependant = confDependant;
            Dependencies = new List<string>();
        }

        public string Dir { get; private set; }
        public RxActionVal? RxAction { get; private set; }
        public TxActionVal? TxAction { get; private set; }
        /// <summary>The extra changes with the configuration: it is sent only with it.</summary>
        public bool ConfDependant { get; private set; }
        /// <summary>The dirs of the extras that go with this one.</summary>
        public List<string> Dependencies { get; private set; }

        public void AddDependecy(string dir)
        {
            Dependencies.Add(dir);
        }
    }
}
