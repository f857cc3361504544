namespace Nit.Pelsario.UpdateLib
{
    /// <summary>A version: VV.RR.BB (version, release, build).</summary>
    public class VVRRBB
    {
        public VVRRBB(byte version, byte release, byte build)
        {
            Version = version;
            Release = release;
            Build = build;
        }

        public byte Version { get; private set; }

        public byte Release { get; private set; }

        public byte Build { get; private set; }

        /// <summary>Negative when this version comes before the other, 0 when they are equal.</summary>
        public int CompareTo(VVRRBB other)
        {
            return (Version << 16 | Release << 8 | Build) - (other.Version << 16 | other.Release << 8 | other.Build);
        }

        public override string ToString()
        {
            return Version + "." + Release + "." + Build;
        }
    }

    /// <summary>A version as major.minor.</summary>
    public class Version
    {
        public int Mayor { get; set; }

        public int Minor { get; set; }

        public override string ToString()
        {
            return Mayor + "." + Minor;
        }
    }

    /// <summary>What the device said of itself; null where it did not answer.</summary>
    public class DevInfoData
    {
        public byte? ModObj { get; internal set; }

        public VVRRBB FwVersion { get; internal set; }

        public VVRRBB HwVersion { get; internal set; }

        public byte? DeviceState { get; internal set; }

        public ushort? BufferSize { get; internal set; }
    }

    /// <summary>What a device must be to pass validation.</summary>
    public class ValidationInfo
    {
        public ValidationInfo(byte objModel, VVRRBB firmware, byte state, bool nocheck)
        {
            ObjModel = objModel;
            Firmware = firmware;
            State = state;
            NoCheck = nocheck;
        }

        public byte ObjModel { get; private set; }

        public VVRRBB Firmware { get; private set; }

        public byte State { get; private set; }

        /// <summary>Identify only, check nothing.</summary>
        public bool NoCheck { get; private set; }
    }

    public class ValidationResult
    {
        public enum Validation
        {
            /// <summary>No validation was asked.</summary>
            None,
            Success,
            Failed
        }

        public Validation IsValid { get; internal set; }

        /// <summary>The device runs a later firmware than the expected one.</summary>
        public bool IsDowngrade { get; internal set; }

        public DeviceInformation.DeviceError Error { get; internal set; }
    }
}
