using System;
using System.Collections;
using System.Data;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using Calravia.ModBusCurve;
using CalraVia.Core.ParametersManagement;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Providers;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>
    /// A Modbus device: its parameters read at start (and again on a change of device), polled
    /// while monitoring runs, printed to a file and tested; its samples feed the chart. Upload,
    /// download, firmware update and device information belong to the other families.
    /// </summary>
    class ModbusManager : IProtocolManager
    {
        /// <summary>
        /// Time between two reads of the parameters while monitoring runs (ms).
        /// </summary>
        private const int MONITORING_INTERVAL = 1000;

        /// <summary>
        /// The columns of the samples the two time charts draw against the time.
        /// </summary>
        private const string CURRENT_COLUMN = "I";
        private const string REVOLUTIONS_COLUMN = "giri";

        private readonly object _monitoringLock = new object();
        private ProtocolManager _protocolManager;
        private System.Timers.Timer _monitoringTimer;
        private bool _loggingActive;

        public event ParametersUpdatedhandler ParametersUpdated;

        internal ModbusManager()
        {
            _protocolManager = new ProtocolManager();
        }

        #region IProtocolManager Members

        public void ParseProtocolInfo()
        {
            AppAttributes.ProtocolInformations = new MODBUSProtocolInfos
            {
                DeviceFriendlyName = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/deviceFriendlyName"),
                DeviceID = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/deviceID"),
                NominalCurrentParameter = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/nominalCurrentParameter", null)
            };
        }

        public void CreateMultiDeviceInfo()
        {
            MultiDeviceInfo multiDevInfo = new MultiDeviceInfo();
            multiDevInfo.ManagedProtocolProvider = ManagedProtocolProvider.MODBUS;

            // ParseProtocolInfo must run first, or devInfo is null and the next lines throw.
            MODBUSProtocolInfos devInfo = AppAttributes.ProtocolInformations as MODBUSProtocolInfos;
            SingleDeviceInfo deviceInfo = new SingleDeviceInfo();
            deviceInfo.SetDeviceCodes(null, null, devInfo.DeviceID);
            multiDevInfo.AddDevice(deviceInfo);

            // The parameters RunInitOperation reads go to this device.
            AppHelper.Mdev = multiDevInfo;
        }

        /// <summary>
        /// Reads the device's parameters into the first device of AppHelper.Mdev and raises
        /// ParametersUpdated with them. A device that cannot be read is reported to the user; then
        /// with cancelMeansApplicationExit the application ends.
        /// </summary>
        public bool RunInitOperation(Form parent, bool cancelMeansApplicationExit)
        {
            ParametersTree parameters;
            try
            {
                parameters = _protocolManager.ReadParameters();
            }
            catch (Exception e)
            {
                LogManager.LogException(e, "[ModbusManager][RunInitOperation]");
                MessageBox.Show(parent, e.Message, AppAttributes.SoftwareFriendlyName.Replace('_', ' '), MessageBoxButtons.OK, MessageBoxIcon.Error);
                if (cancelMeansApplicationExit)
                    Application.Exit();
                return false;
            }

            AppHelper.FirstDeviceInfo.DeviceParametersSet = parameters;
            OnParametersUpdated(parameters);
            return true;
        }

        public void UploadConfiguration(Form parent, out bool operationCorrectlyCompleted)
        {
            throw new NotSupportedException();
        }

        public void DownloadConfiguration(XmlDocument project, Form parent, out bool operationCorrectlyCompleted)
        {
            throw new NotSupportedException();
        }

        public void UpdateFirmware(Form parent, out bool operationCorrectlyCompleted)
        {
            throw new NotSupportedException();
        }

        public void DeviceInfo(Form parent, out bool operationCorrectlyCompleted)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Ends the monitoring and drops the library instance.
        /// </summary>
        public void Dispose()
        {
            StopMonitoring();
            _protocolManager = null;
        }

        /// <summary>
        /// A new library instance, on the device the settings name now; the protocol log goes on
        /// if it was on.
        /// </summary>
        public void RecreateProtocolInstance()
        {
            _protocolManager = new ProtocolManager();
            if (_loggingActive)
                ActivateLogging(true);
        }

        /// <summary>
        /// From now on the parameters are read again every MONITORING_INTERVAL and raised with
        /// ParametersUpdated, on a thread of the pool, until StopMonitoring. A read that fails is
        /// logged and the next one tried.
        /// </summary>
        public void StartMonitoring()
        {
            lock (_monitoringLock)
            {
                if (_monitoringTimer != null)
                    return;

                _monitoringTimer = new System.Timers.Timer(MONITORING_INTERVAL);
                // One read at a time: the timer is started again when a read is over.
                _monitoringTimer.AutoReset = false;
                _monitoringTimer.Elapsed += MonitoringTimer_Elapsed;
                _monitoringTimer.Start();
            }
        }

        public void StopMonitoring()
        {
            lock (_monitoringLock)
            {
                if (_monitoringTimer == null)
                    return;

                _monitoringTimer.Stop();
                _monitoringTimer.Dispose();
                _monitoringTimer = null;
            }
        }

        public ProtocolManager GetProtocolManagerInstance()
        {
            return _protocolManager;
        }

        /// <summary>
        /// The chart's request (its CurveRenderingMode): { the samples, the nominal current }. The
        /// time charts get the time and their quantity (I against time, revolutions against time);
        /// any other request gets every column. Null when the device cannot give them.
        /// </summary>
        public object GetDataForControl(object obj)
        {
            try
            {
                DataTable samples = _protocolManager.ReadSamples();
                string column = null;
                if (obj is CurveRenderingMode)
                {
                    switch ((CurveRenderingMode)obj)
                    {
                        case CurveRenderingMode.IimpedenzaETime:
                            column = CURRENT_COLUMN;
                            break;
                        case CurveRenderingMode.IgiriETime:
                            column = REVOLUTIONS_COLUMN;
                            break;
                    }
                }

                if (column != null && samples.Columns.Contains(column))
                    samples = samples.DefaultView.ToTable(false, samples.Columns[0].ColumnName, column);

                return new object[] { samples, GetNominalCurrent() };
            }
            catch (Exception e)
            {
                LogManager.LogException(e, "[ModbusManager][GetDataForControl]");
                return null;
            }
        }

        /// <summary>
        /// Writes the device's parameters as read now, by category (address, id, description and
        /// value, tab separated), to a file of the shared documents folder, and returns its path.
        /// </summary>
        public string PrintToFile()
        {
            ParametersTree parameters = _protocolManager.ReadParameters();
            MODBUSProtocolInfos devInfo = AppAttributes.ProtocolInformations as MODBUSProtocolInfos;
            DateTime now = DateTime.Now;

            string folder = AppFolderManager.GetFolder(FolderTypes.SharedDoc);
            Directory.CreateDirectory(folder);
            string fileName = Path.Combine(folder, string.Format("{0}_{1:yyyyMMdd_HHmmss}.txt", devInfo.DeviceFriendlyName, now));
            using (StreamWriter writer = new StreamWriter(fileName))
            {
                writer.WriteLine("{0}\t{1}\t{2:yyyy-MM-dd HH:mm:ss}", devInfo.DeviceFriendlyName, devInfo.DeviceID, now);
                parameters.NodesTreeWithCategoriesAndParameters.ForEach(node => Print(writer, node));
            }
            return fileName;
        }

        /// <summary>
        /// Ends the monitoring; the parameters read are dropped until the next RunInitOperation.
        /// </summary>
        public void CloseSession()
        {
            StopMonitoring();
            AppHelper.FirstDeviceInfo.DeviceParametersSet = null;
        }

        /// <summary>
        /// The requests to the device are logged in the log folder, or no more.
        /// </summary>
        public void ActivateLogging(bool active)
        {
            _loggingActive = active;
            _protocolManager.ActivateLogging(active, AppFolderManager.GetFolder(FolderTypes.LogFolder));
        }

        #endregion

        private void MonitoringTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            System.Timers.Timer timer = (System.Timers.Timer)sender;
            try
            {
                ParametersTree parameters = _protocolManager.ReadParameters();
                if (timer == _monitoringTimer)
                    OnParametersUpdated(parameters);
            }
            catch (Exception ex)
            {
                LogManager.LogException(ex, "[ModbusManager][Monitoring]");
            }

            lock (_monitoringLock)
            {
                if (timer == _monitoringTimer)
                    timer.Start();
            }
        }

        private void OnParametersUpdated(ParametersTree parameters)
        {
            if (ParametersUpdated != null)
                ParametersUpdated(parameters);
        }

        /// <summary>
        /// The value of the parameter the settings name as nominal current; 0 when none.
        /// </summary>
        private double GetNominalCurrent()
        {
            string id = (AppAttributes.ProtocolInformations as MODBUSProtocolInfos).NominalCurrentParameter;
            if (string.IsNullOrEmpty(id))
                return 0;

            Hashtable values = ModbusUtilities.GetParameterValues(_protocolManager.ReadParameters());
            return values.ContainsKey(id) ? double.Parse((string)values[id], CultureInfo.InvariantCulture) : 0;
        }

        private static void Print(StreamWriter writer, GenericTreeItem node)
        {
            ModbusParameter parameter = node.LinkedItem as ModbusParameter;
            if (parameter != null)
                writer.WriteLine("{0}\t{1}\t{2}\t{3}", parameter.Address, parameter.Id, node.Desc, parameter.Value);
            else
                writer.WriteLine("[{0}]", node.Desc);

            node.Children.ForEach(child => Print(writer, child));
        }
    }
}
