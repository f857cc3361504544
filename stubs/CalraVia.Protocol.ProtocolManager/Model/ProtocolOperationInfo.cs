// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using System.Collections.Generic;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager.Parameters;
using FolderDevice;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// One operation queued on a device: its type, the files it carries (to send, or, for an
    /// upload, naming the directories asked), the folder the files received go to, its rules, and
    /// after the run the files received.
    /// </summary>
    public class ProtocolOperationInfo
    {
        private readonly List<BTFileInfo> _fileListRx = new List<BTFileInfo>();
        private readonly List<DeviceRule> _rulesTx = new List<DeviceRule>();
        private readonly List<DeviceRule> _rulesRx = new List<DeviceRule>();

        public ProtocolOperationInfo(OperationType operationType)
            : this(operationType, null, 0, null)
        {
        }

        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> files)
            : this(operationType, files, 0, null)
        {
        }

        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> files, int timeoutMs)
            : this(operationType, files, timeoutMs, null)
        {
        }

        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> files, string folder)
            : this(operationType, files, 0, folder)
        {
        }

        /// <summary>
        /// timeoutMs is the time the device has to answer (the folder device answers at once).
        /// </summary>
        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> files, int timeoutMs, string folder)
        {
            OperationType = operationType;
            Files = files ?? new List<BTFileInfo>();
            Folder = folder;
        }

        public List<BTFileInfo> FileListRx
        {
            get { return _fileListRx; }
        }

        internal OperationType OperationType { get; private set; }

        internal List<BTFileInfo> Files { get; private set; }

        internal string Folder { get; private set; }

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
