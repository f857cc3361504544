/*
 * PelsarioManager members that throw NotSupportedException on every call, except
 * GetProtocolManagerInstance, which returns the current _protocolManager. Callers must check the
 * device family before calling any other member here.
 */
using System;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>
    /// What a Pelsario device does not support: monitoring, live data, printing, sessions and
    /// protocol logging belong to the Modbus family.
    /// </summary>
    partial class PelsarioManager
    {
        /// <summary>
        /// Unlike the Modbus version, this neither returns false nor ends the application; the
        /// caller gets the exception instead.
        /// </summary>
        public bool RunInitOperation(Form parent, bool cancelMeansApplicationExit)
        {
            throw new NotSupportedException();
        }

        public void RecreateProtocolInstance()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Stopping also throws, even when monitoring never started, so a caller that stops
        /// monitoring unconditionally must catch this.
        /// </summary>
        public void StopMonitoring()
        {
            throw new NotSupportedException();
        }

        public void StartMonitoring()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Returns the field as it stands, without creating an instance.
        /// </summary>
        public ProtocolManager GetProtocolManagerInstance()
        {
            return _protocolManager;
        }

        public object GetDataForControl(object obj)
        {
            throw new NotSupportedException();
        }

        public string PrintToFile()
        {
            throw new NotSupportedException();
        }

        public void CloseSession()
        {
            throw new NotSupportedException();
        }

        public void ActivateLogging(bool active)
        {
            throw new NotSupportedException();
        }
    }
}
