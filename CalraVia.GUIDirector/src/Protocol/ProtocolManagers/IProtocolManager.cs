/*
 * Specifies what the director needs from a device protocol layer: a ParametersUpdated event,
 * startup through RunInitOperation, configuration upload and download, firmware update, device
 * info, and helpers for monitoring, logging and sessions. Management operations take a parent Form
 * and report success through an out flag instead of a return value.
 */
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Providers;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal interface IProtocolManager
    {

        #region Events
        event ParametersUpdatedhandler ParametersUpdated;
        #endregion

        #region Methods
        #region Startup
        bool RunInitOperation(Form parent, bool cancelMeansApplicationExit);
        void CreateMultiDeviceInfo();
        #endregion

        #region Management
        void UploadConfiguration(Form parent, out bool operationCorrectlyCompleted);
        void DownloadConfiguration(XmlDocument project, Form parent, out bool operationCorrectlyCompleted);
        void UpdateFirmware(Form parent, out bool operationCorrectlyCompleted);
        void DeviceInfo(Form parent, out bool operationCorrectlyCompleted);
        #endregion

        #region Management - Helper
        /// <summary>
        /// This is declared here rather than inherited from IDisposable, so a using statement
        /// cannot dispose a value of this interface type.
        /// </summary>
        void Dispose();
        void RecreateProtocolInstance();
        void StopMonitoring();
        void StartMonitoring();
        void ParseProtocolInfo();
        CalraVia.Protocol.ProtocolManager.ProtocolManager GetProtocolManagerInstance();
        object GetDataForControl(object obj);
        string PrintToFile();
        void CloseSession();
        void ActivateLogging(bool active);

        #endregion
        #endregion

    }
}
