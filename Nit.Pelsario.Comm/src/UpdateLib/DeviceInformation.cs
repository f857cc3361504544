using System;
using System.Threading;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;

namespace Nit.Pelsario.UpdateLib
{
    /// <summary>
    /// Identifies the device: asks its object model, firmware and hardware versions, state and
    /// buffer, one after the other, each answer awaited up to Timeout; and validates it against
    /// what is expected. The result comes through OnDeviceInformationResult, from a worker thread.
    /// </summary>
    public class DeviceInformation
    {
        public enum DeviceError
        {
            None,
            NotCompleted,
            ConnectionFailed,
            FWVersionValidationFailed,
            StateValidationFailed,
            ModelValidationFailed,
            GenericException
        }

        public delegate void OnDeviceInformationResultEventHandler(DevInfoData info, ValidationResult result, string additional);

        public event OnDeviceInformationResultEventHandler OnDeviceInformationResult;

        private readonly DevInfoData _info = new DevInfoData();
        private volatile bool _closed;

        public DeviceInformation()
        {
            Timeout = 15000;
        }

        /// <summary>How long each answer is awaited, in ms.</summary>
        public int Timeout { get; set; }

        /// <summary>The firmware version, as told by someone who saw the device answer.</summary>
        public Version FwV { get; set; }

        /// <summary>The hardware version, as told by someone who saw the device answer.</summary>
        public Version HwV { get; set; }

        public void Identification()
        {
            Start(null);
        }

        public void Validation(ValidationInfo expected)
        {
            Start(expected);
        }

        /// <summary>Stops waiting; no result is raised afterwards.</summary>
        public void Close()
        {
            _closed = true;
        }

        private void Start(ValidationInfo expected)
        {
            new Thread(() => Run(expected)) { IsBackground = true, Name = "Pelsario device information" }.Start();
        }

        private void Run(ValidationInfo expected)
        {
            ValidationResult result = new ValidationResult();
            string additional = string.Empty;
            try
            {
                Core core = CoreFactory.GetCore();
                if (!core.IsConnected)
                    result.Error = DeviceError.ConnectionFailed;
                else
                {
                    using (DeviceQuery query = new DeviceQuery(core))
                        result.Error = Identify(query) ? DeviceError.None : DeviceError.NotCompleted;
                    if (result.Error == DeviceError.None && expected != null)
                        Validate(expected, result);
                }
            }
            catch (Exception ex)
            {
                result.Error = DeviceError.GenericException;
                additional = ex.Message;
            }

            if (!_closed && OnDeviceInformationResult != null)
                OnDeviceInformationResult(_info, result, additional);
        }

        /// <summary>True when every answer came.</summary>
        private bool Identify(DeviceQuery query)
        {
            ResponseObjectModel model = query.Ask<ResponseObjectModel>(new AskObjectModel(), Timeout);
            if (model == null || _closed)
                return false;
            _info.ModObj = model.FieldObjectModel;

            ResponseFwVersion fw = query.Ask<ResponseFwVersion>(new AskFwVersion(), Timeout);
            if (fw == null || _closed)
                return false;
            _info.FwVersion = new VVRRBB(fw.MajorVersionFW, fw.MinorVersionFW, fw.RevisionCountFW);

            ResponseHwVersion hw = query.Ask<ResponseHwVersion>(new AskHwVersion(), Timeout);
            if (hw == null || _closed)
                return false;
            _info.HwVersion = new VVRRBB(hw.FieldMajorVersionHW, hw.FieldMinorVersionHW, hw.FieldHardwarePlatform);

            ResponseStateElement state = query.Ask<ResponseStateElement>(new AskStateElement(), Timeout);
            if (state == null || _closed)
                return false;
            _info.DeviceState = state.FieldNumber > 0 ? state.FieldState[0] : (byte)0;

            ResponseBuffer buffer = query.Ask<ResponseBuffer>(new AskBuffer(), Timeout);
            if (buffer == null || _closed)
                return false;
            _info.BufferSize = buffer.FieldBufferSize;
            return true;
        }

        /// <summary>
        /// Model, then firmware (an older one fails, a later one passes as a downgrade), then
        /// state; with NoCheck nothing is compared.
        /// </summary>
        private void Validate(ValidationInfo expected, ValidationResult result)
        {
            result.IsValid = ValidationResult.Validation.Failed;
            if (!expected.NoCheck)
            {
                if (_info.ModObj != expected.ObjModel)
                {
                    result.Error = DeviceError.ModelValidationFailed;
                    return;
                }
                int firmware = _info.FwVersion.CompareTo(expected.Firmware);
                if (firmware < 0)
                {
                    result.Error = DeviceError.FWVersionValidationFailed;
                    return;
                }
                if (_info.DeviceState != expected.State)
                {
                    result.Error = DeviceError.StateValidationFailed;
                    return;
                }
                result.IsDowngrade = firmware > 0;
            }
            result.IsValid = ValidationResult.Validation.Success;
        }
    }
}
