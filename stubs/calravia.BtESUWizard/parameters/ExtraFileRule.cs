// Stand-in for the embedded BtESU wizard library calravia.BtESUWizard (not in the repository),
// written from its callers in the main program; the device is a folder (stubs/FolderDevice).
namespace calravia.BtESUWizard.parameters
{
    /// <summary>
    /// What an operation does with one directory of extra files of the device. The settings give
    /// the action by name (appParams/extra/rules/tx|rx/@action):
    /// transmit None (the files sent for the directory are stored), Replace (the directory is
    /// emptied first), Delete (the directory is emptied, nothing stored);
    /// receive None (the directory is not read back), Get (its files are read back).
    /// </summary>
    public class ExtraFileRule
    {
        public enum TxActionVal
        {
            None,
            Replace,
            Delete
        }

        public enum RxActionVal
        {
            None,
            Get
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
