namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    /// <summary>
    /// Parameter set for MODBUS devices: the device's name and id, and the parameter that holds
    /// its nominal current (the line of the chart; none when the settings name none).
    /// </summary>
    class MODBUSProtocolInfos : ProtocolInfos
    {
        internal string DeviceFriendlyName;
        internal string DeviceID;
        internal string NominalCurrentParameter;

        public MODBUSProtocolInfos()
        {
        }
    }
}
