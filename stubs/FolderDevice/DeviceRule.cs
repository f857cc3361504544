// Stand-in for a device of the main program (see Device.cs): a rule of an operation, as the
// device applies it.
using System;

namespace FolderDevice
{
    /// <summary>
    /// What a download does with a directory of the device: None stores the files sent for it,
    /// Replace empties it first, Delete empties it and stores nothing.
    /// </summary>
    public enum TxAction
    {
        None,
        Replace,
        Delete
    }

    /// <summary>
    /// What an upload does with a directory of the device: Get sends back its files, None does not.
    /// </summary>
    public enum RxAction
    {
        None,
        Get
    }

    /// <summary>
    /// A transmit or receive rule for one directory of the device. The protocol libraries hand their
    /// own rules on by the name of their action (NONE/None, REPLACE/Replace, ... whatever the case).
    /// </summary>
    public class DeviceRule
    {
        private DeviceRule(int dir, bool confDependent)
        {
            Dir = dir.ToString();
            ConfDependent = confDependent;
        }

        /// <summary>
        /// A transmit rule; a configuration-dependent one applies only when the configuration
        /// archive is sent with the files.
        /// </summary>
        public static DeviceRule Tx(int dir, string action, bool confDependent)
        {
            return new DeviceRule(dir, confDependent) { TxAction = (TxAction)Enum.Parse(typeof(TxAction), action, true) };
        }

        public static DeviceRule Rx(int dir, string action)
        {
            return new DeviceRule(dir, false) { RxAction = (RxAction)Enum.Parse(typeof(RxAction), action, true) };
        }

        public string Dir { get; private set; }

        public bool ConfDependent { get; private set; }

        public TxAction TxAction { get; private set; }

        public RxAction RxAction { get; private set; }
    }
}
