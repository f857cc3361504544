// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Parameters
{
    /// <summary>
    /// What an operation does with one directory of extra files of the device. The settings give
    /// the action by name (appParams/extra/rules/tx|rx/@action):
    /// transmit NONE (the files sent for the directory are stored), REPLACE (the directory is
    /// emptied first), DELETE (the directory is emptied, nothing stored);
    /// receive NONE (the directory is not read back), GET (its files are read back).
    /// </summary>
    public class ExtraFileRule
    {
        public enum TxActionVal
        {
            NONE,
            REPLACE,
            DELETE
        }

        public enum RxActionVal
        {
            NONE,
            GET
        }

        /// <summary>
        /// A transmit rule; a configuration-dependent one applies only when the configuration is
        /// sent too.
        /// </summary>
        public ExtraFileRule(int dir, TxActionVal txAction, bool confDependent)
        {
            Dir = dir;
            TxAction = txAction;
            ConfDependent = confDependent;
        }

        public ExtraFileRule(int dir, RxActionVal rxAction)
        {
            Dir = dir;
            RxAction = rxAction;
        }

        public int Dir { get; private set; }

        public TxActionVal TxAction { get; private set; }

        public RxActionVal RxAction { get; private set; }

        public bool ConfDependent { get; private set; }
    }
}
