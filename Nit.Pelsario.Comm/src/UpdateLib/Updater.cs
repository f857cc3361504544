using System;
using System.IO;
using System.Linq;
using System.Threading;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.Comm.Core;

namespace Nit.Pelsario.UpdateLib
{
    /// <summary>
    /// Updates the firmware of a device module: unless told not to check, asks the device's
    /// firmware version first (the same version aborts, a later one is reported as a downgrade
    /// and the update goes on), then sends the BIN file as a blocked ExecuteFirmwareUpgrade
    /// through the Core, in frames no larger than the device buffer, each acknowledged; the Core
    /// reports the steps through OnProgressStepsSending. The result comes through
    /// OnBINUpgradeResult, from a worker thread.
    /// </summary>
    public class Updater
    {
        public enum UpdateError
        {
            None,
            Aborted,
            Downgrade,
            FailedPacketSending,
            FileNotFound,
            GenericException
        }

        public delegate void OnBINUpgradeResultEventHandler(UpdateError error, string additional);

        public event OnBINUpgradeResultEventHandler OnBINUpgradeResult;

        private readonly Action<string> _textout;
        private readonly byte _moduleId;
        private readonly VVRRBB _fileVersion;
        private readonly bool _noCheck;
        private readonly uint _baseAddr;
        private Version _target;
        private Version _fwV;
        private Version _hwV;
        private volatile bool _closed;

        /// <summary>
        /// An updater that tells, through textout, whether the device needs the update to a target
        /// version, once its firmware and hardware versions are known (FwV, HwV).
        /// </summary>
        public Updater(Action<string> textout, DeviceInformation dev)
        {
            _textout = textout;
            if (dev != null)
            {
                _fwV = dev.FwV;
                _hwV = dev.HwV;
            }
        }

        /// <summary>
        /// An updater of a module's firmware from a BIN file of the given version.
        /// progresssteps is taken for the configuration's sake: the Core reports one step per
        /// frame sent.
        /// </summary>
        public Updater(byte moduleid, string pathname, byte fileversion, byte filerelease, byte filebuild, int buffdim, bool nocheck, int progresssteps, uint baseAddr)
        {
            _moduleId = moduleid;
            _fileVersion = new VVRRBB(fileversion, filerelease, filebuild);
            _noCheck = nocheck;
            _baseAddr = baseAddr;
            Timeout = 15000;
        }

        /// <summary>How long the version answer is awaited, in ms.</summary>
        public int Timeout { get; set; }

        public Version FwV
        {
            set { _fwV = value; Tell(); }
        }

        public Version HwV
        {
            set { _hwV = value; Tell(); }
        }

        /// <summary>
        /// Asks the device its versions, to tell whether it needs the target version.
        /// </summary>
        public void update(Version target)
        {
            _target = target;
            Core core = CoreFactory.GetCore();
            core.SendMessage(new AskFwVersion());
            core.SendMessage(new AskHwVersion());
            Tell();
        }

        /// <summary>Stops; no result is raised afterwards.</summary>
        public void Close()
        {
            _closed = true;
        }

        public void UpdateFirmwareModule(string path, int buffdim, ref Core core)
        {
            Core link = core;
            new Thread(() => Run(path, buffdim, link)) { IsBackground = true, Name = "Pelsario updater" }.Start();
        }

        private void Run(string path, int buffdim, Core core)
        {
            try
            {
                if (!File.Exists(path))
                {
                    Result(UpdateError.FileNotFound, path);
                    return;
                }

                if (!_noCheck)
                {
                    ResponseFwVersion device;
                    using (DeviceQuery query = new DeviceQuery(core))
                        device = query.Ask<ResponseFwVersion>(new AskFwVersion(), Timeout);
                    if (device == null)
                    {
                        Result(UpdateError.FailedPacketSending, "The device did not tell its firmware version.");
                        return;
                    }
                    int compared = new VVRRBB(device.MajorVersionFW, device.MinorVersionFW, device.RevisionCountFW).CompareTo(_fileVersion);
                    if (compared == 0)
                    {
                        Result(UpdateError.Aborted, _fileVersion.ToString());
                        return;
                    }
                    if (compared > 0)
                        Result(UpdateError.Downgrade, _fileVersion.ToString());
                }

                Message upgrade = (Message)CommandController.CommandsList[CommandController.FIRMWARE_UPGRADE].Clone();
                upgrade.FieldINFO = new[] { _moduleId, (byte)(_baseAddr >> 24), (byte)(_baseAddr >> 16), (byte)(_baseAddr >> 8), (byte)_baseAddr,
                                            _fileVersion.Version, _fileVersion.Release, _fileVersion.Build }.Concat(File.ReadAllBytes(path)).ToArray();

                bool? sent = null;
                ManualResetEvent end = new ManualResetEvent(false);
                Core.OnBlockedMessagesEndSendingEventHandler ended = ok => { sent = ok; end.Set(); };
                core.OnBlockedMessagesEndSending += ended;
                try
                {
                    core.SendBlockedMessage(upgrade, buffdim);
                    while (!end.WaitOne(200) && core.IsConnected && !_closed)
                    {
                    }
                }
                finally
                {
                    core.OnBlockedMessagesEndSending -= ended;
                }
                Result(sent == true ? UpdateError.None : UpdateError.FailedPacketSending, string.Empty);
            }
            catch (Exception ex)
            {
                Result(UpdateError.GenericException, ex.Message);
            }
        }

        private void Result(UpdateError error, string additional)
        {
            if (!_closed && OnBINUpgradeResult != null)
                OnBINUpgradeResult(error, additional);
        }

        private void Tell()
        {
            if (_textout == null || _target == null || _fwV == null || _hwV == null)
                return;

            bool needed = _fwV.Mayor < _target.Mayor || (_fwV.Mayor == _target.Mayor && _fwV.Minor < _target.Minor);
            _textout(string.Format("Firmware {0} (hardware {1}): update to {2} {3}", _fwV, _hwV, _target, needed ? "needed" : "not needed"));
        }
    }
}
