// Stand-in for the embedded BtESU wizard library calravia.BtESUWizard (not in the repository),
// written from its callers in the main program; the device is a folder (stubs/FolderDevice).
using System.Collections.Generic;
using CalraVia.Core.FileManagement;
using calravia.BtESUWizard.parameters;
using FolderDevice;

namespace calravia.BtESUWizard.model
{
    /// <summary>
    /// One operation queued on a device: its type, the files it carries (to send, or, for Rx,
    /// naming the directories asked), its rules, and after the run the files received.
    /// </summary>
    public class ProtocolOperationInfo
    {
        private readonly List<BTFileInfo> _fileListRx = new List<BTFileInfo>();
        private readonly List<DeviceRule> _rulesTx = new List<DeviceRule>();
        private readonly List<DeviceRule> _rulesRx = new List<DeviceRule>();

        public ProtocolOperationInfo(OperationType operationType)
            : this(operationType, null, 0)
        {
        }

        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> files)
            : this(operationType, files, 0)
        {
        }

        /// <summary>
        /// timeoutMs is the time the device has to answer (the folder device answers at once).
        /// </summary>
        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> files, int timeoutMs)
        {
            OperationType = operationType;
            Files = files ?? new List<BTFileInfo>();
        }

        public List<BTFileInfo> FileListRx
        {
            get { return _fileListRx; }
        }

        internal OperationType OperationType { get; private set; }

        internal List<BTFileInfo> Files { get; private set; }

        internal List<DeviceRule> RulesTx
        {
            get { return _rulesTx; }
        }

        internal List<DeviceRule> RulesRx
        {
            get { return _rulesRx; }
        }

        public void AddRuleTx(int dir, ExtraFileRule.TxActionVal action, bool confDependent)
        {
            _rulesTx.Add(DeviceRule.Tx(dir, action.ToString(), confDependent));
        }

        public void AddRuleRx(int dir, ExtraFileRule.RxActionVal action)
        {
            _rulesRx.Add(DeviceRule.Rx(dir, action.ToString()));
        }
    }
}
