using System.Linq;
using CalraVia.Protocol.ProtocolManager.Model;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// The device description the protocol managers built, for the queue of operations and the
    /// device's parameters.
    /// </summary>
    internal static class AppHelper
    {
        /// <summary>
        /// The devices of the protocol manager library.
        /// </summary>
        internal static MultiDeviceInfo Mdev { get; set; }

        /// <summary>
        /// The devices of the embedded BtESU wizard.
        /// </summary>
        internal static calravia.BtESUWizard.model.MultiDeviceInfo Mdev_BTEsuWiz33 { get; set; }

        internal static SingleDeviceInfo FirstDeviceInfo
        {
            get { return Mdev.DeviceInfos.First(); }
        }

        internal static calravia.BtESUWizard.model.SingleDeviceInfo FirstDeviceInfoBTEsuWiz33
        {
            get { return Mdev_BTEsuWiz33.DeviceInfos.First(); }
        }
    }
}
