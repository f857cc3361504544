/*
 * Each class describes one device answer by handing the base constructor FT Resp, its own FC, a PD
 * length of 0 and default INFO bytes. These instances are the prototypes that CommandController
 * registers: Message.Parse clones the one whose FT and FC match a received frame and overwrites
 * FT, FC, PD and INFO with the received bytes. The properties then read their fields out of INFO
 * on every access through Info, InfoNumber and InfoBytes. Reads past the end give 0 or shorter
 * arrays rather than exceptions, so a short answer yields zeros. Variable layouts compute their
 * offsets from count bytes in INFO at each read.
 */
using System.Collections.Generic;
using fmh;

namespace Nit.Pelsario.Comm.Command
{
    // Answers of the device (FT Resp). An answer to an Ask has the FC of the Ask; the fields are
    // read out of INFO, numbers big-endian.

    public class ResponseObjectModel : Message
    {
        /// <summary>
        /// The parameterless constructor builds the registry prototype, whose two zero INFO bytes
        /// are replaced when a frame is parsed.
        /// </summary>
        public ResponseObjectModel() : this(0, 0) { }

        public ResponseObjectModel(byte objectModel, byte variant) : base(Type.Resp, 0x01, 0, objectModel, variant) { }

        public byte FieldObjectModel { get { return Info(0); } }

        public byte FieldVariant { get { return Info(1); } }
    }

    public class ResponseFwVersion : Message
    {
        public ResponseFwVersion() : this(0, 0, 0) { }

        /// <summary>
        /// The version bytes are stored in INFO in the order the getters read them: major at 0,
        /// minor at 1, revision at 2.
        /// </summary>
        public ResponseFwVersion(byte major, byte minor, byte revision) : base(Type.Resp, 0x02, 0, major, minor, revision) { }

        public byte MajorVersionFW { get { return Info(0); } }

        public byte MinorVersionFW { get { return Info(1); } }

        public byte RevisionCountFW { get { return Info(2); } }
    }

    public class ResponseHwVersion : Message
    {
        public ResponseHwVersion() : this(0, 0, 0) { }

        public ResponseHwVersion(byte platform, byte major, byte minor) : base(Type.Resp, 0x03, 0, platform, major, minor) { }

        public byte FieldHardwarePlatform { get { return Info(0); } }

        public byte FieldMajorVersionHW { get { return Info(1); } }

        public byte FieldMinorVersionHW { get { return Info(2); } }
    }

    /// <summary>Size of the device buffer.</summary>
    public class ResponseBuffer : Message
    {
        public ResponseBuffer() : this(0) { }

        /// <summary>
        /// The size goes in high byte first so that FieldBufferSize reads it back; for example,
        /// 0x1234 becomes INFO 12 34, and InfoNumber(0, 2) shifts 0x12 up and ors in 0x34.
        /// </summary>
        public ResponseBuffer(ushort size) : base(Type.Resp, 0x04, 0, (byte)(size >> 8), (byte)size) { }

        public ushort FieldBufferSize { get { return (ushort)InfoNumber(0, 2); } }
    }

    /// <summary>The language groups, one byte each.</summary>
    public class ResponseLingGroup : Message
    {
        public ResponseLingGroup() : this(0, 0, 0, 0, 0) { }

        public ResponseLingGroup(byte g1, byte g2, byte g3, byte g4, byte g5) : base(Type.Resp, 0x05, 0, g1, g2, g3, g4, g5) { }

        /// <summary>
        /// Returns the INFO array itself, not a copy, so changing the returned array changes the
        /// message. Its length is whatever arrived, not fixed at five.
        /// </summary>
        public byte[] FieldLanguageGroups { get { return FieldINFO; } }
    }

    /// <summary>
    /// INFO: platform, audio, n, n display input methods, indications, number of software
    /// elements (s), multi-line number, m, m language groups, icon groups, then s software
    /// elements of 4 bytes (id, version, release, build).
    /// </summary>
    public class ResponseConfigurationDescription : Message
    {
        /// <summary>
        /// Eight zero bytes are exactly what the offsets need when every count is 0: n=0 puts
        /// indications at 3, the element count at 4, multi-line at 5, m at 6 and icon groups at 7.
        /// </summary>
        public ResponseConfigurationDescription() : base(Type.Resp, 0x06, 0, new byte[8]) { }

        public byte FieldHardwarePlatform { get { return Info(0); } }

        public byte FieldAudio { get { return Info(1); } }

        public byte[] FieldDisplayInputMethod { get { return InfoBytes(3, Info(2)); } }

        /// <summary>
        /// Everything after the input methods shifts with the count at INFO[2]; with n=2, the
        /// methods are at 3..4, indications at 5 and the software element count at 6.
        /// </summary>
        private int AfterInputMethods { get { return 3 + Info(2); } }

        public byte FieldIndications { get { return Info(AfterInputMethods); } }

        public byte FieldNumberOfSoftwareElements { get { return Info(AfterInputMethods + 1); } }

        public byte FieldNumberMultiLine { get { return Info(AfterInputMethods + 2); } }

        public byte[] FieldLanguageGroups { get { return InfoBytes(AfterInputMethods + 4, Info(AfterInputMethods + 3)); } }

        /// <summary>
        /// Example: n=2 and m=3 give AfterInputMethods=5, m read at INFO[8], groups at 9..11,
        /// AfterLanguageGroups=12, icon groups at 12, and software elements from 13.
        /// </summary>
        private int AfterLanguageGroups { get { return AfterInputMethods + 4 + Info(AfterInputMethods + 3); } }

        public byte FieldNumberIconGroups { get { return Info(AfterLanguageGroups); } }

        public List<SoftwareElement> FieldSoftwareElements
        {
            get
            {
                List<SoftwareElement> elements = new List<SoftwareElement>();
                // The count and the offsets are recomputed from INFO on each pass. Elements past
                // the end of INFO come out shorter or empty, because InfoBytes cuts at the end.
                for (int i = 0; i < FieldNumberOfSoftwareElements; i++)
                    elements.Add(new SoftwareElement(InfoBytes(AfterLanguageGroups + 1 + 4 * i, 4)));
                return elements;
            }
        }
    }

    /// <summary>A software element of the device: id, version, release, build.</summary>
    public class SoftwareElement
    {
        private readonly byte[] _bytes;

        public SoftwareElement(byte[] bytes)
        {
            _bytes = bytes;
        }

        public string ToString(int nameWidth, int valueWidth)
        {
            // Each width is divided by 4 before padding. The ID falls back to 0 for an empty
            // element, and V shows all its bytes, the ID included.
            return ("ID=" + (_bytes.Length > 0 ? _bytes[0] : 0)).PadRight(nameWidth / 4) + (" V=" + Message.Hex(_bytes)).PadRight(valueWidth / 4);
        }
    }

    public class ResponseBufferFree : Message
    {
        /// <summary>
        /// Two zero INFO bytes make FieldMaxMsgLen read 0 until a received frame replaces them.
        /// </summary>
        public ResponseBufferFree() : base(Type.Resp, 0x07, 0, 0, 0) { }

        /// <summary>The longest frame the device takes now.</summary>
        public ushort FieldMaxMsgLen { get { return (ushort)InfoNumber(0, 2); } }
    }

    /// <summary>The device asks the host to pause between messages.</summary>
    public class PermisionNackToHOST : Message
    {
        /// <summary>
        /// Four INFO bytes read big-endian; for example, 00 00 01 F4 gives a pause of 500.
        /// </summary>
        public PermisionNackToHOST() : base(Type.Resp, 0x08, 0, 0, 0, 0, 0) { }

        /// <summary>Pause, in milliseconds.</summary>
        public uint FieldPeriodMsgsPause { get { return InfoNumber(0, 4); } }
    }

    /// <summary>INFO: the number of state elements, then their states.</summary>
    public class ResponseStateElement : Message
    {
        public ResponseStateElement() : base(Type.Resp, 0x09, 0, 0) { }

        public byte FieldNumber { get { return Info(0); } }

        /// <summary>
        /// The count comes from INFO[0]; the states are fewer than the count when INFO ends early.
        /// </summary>
        public byte[] FieldState { get { return InfoBytes(1, FieldNumber); } }
    }

    public class ResponseClearStateRegion : Message
    {
        public ResponseClearStateRegion() : base(Type.Resp, 0x0A, 0) { }
    }

    public class ResponseClearState : Message
    {
        public ResponseClearState() : base(Type.Resp, 0x0B, 0) { }
    }

    public class ResponseStateElementId : Message
    {
        public ResponseStateElementId() : base(Type.Resp, 0x0C, 0) { }
    }

    public class ResponseStateRegionId : Message
    {
        public ResponseStateRegionId() : base(Type.Resp, 0x0D, 0) { }
    }

    /// <summary>
    /// INFO: the number of icons (i), n, n mask bytes, then i descriptors of 6 bytes (number,
    /// type, size as 2 bytes, width, height).
    /// </summary>
    public class ResponseIconGroupDescription : Message
    {
        public ResponseIconGroupDescription() : base(Type.Resp, 0x0E, 0, 0, 0) { }

        public byte FieldNumberOfIcons { get { return Info(0); } }

        /// <summary>
        /// The mask bytes start at INFO[2], with their count at INFO[1]; the icon descriptors
        /// follow them.
        /// </summary>
        public byte[] FieldMaskOrSes { get { return InfoBytes(2, Info(1)); } }

        public List<IconDescriptor> FieldIconsDescriptor
        {
            get
            {
                List<IconDescriptor> icons = new List<IconDescriptor>();
                for (int i = 0; i < FieldNumberOfIcons; i++)
                    icons.Add(new IconDescriptor(InfoBytes(2 + Info(1) + 6 * i, 6)));
                return icons;
            }
        }
    }

    public class IconDescriptor
    {
        public IconDescriptor(byte[] bytes)
        {
            // The clone leaves the caller's array untouched. Resize pads a short slice with zeros
            // so that indexes 0..5 exist, and drops bytes past the sixth.
            bytes = (byte[])bytes.Clone();
            System.Array.Resize(ref bytes, 6);
            FieldIconNumber = bytes[0];
            FieldIconType = bytes[1];
            FieldIconSize = new[] { bytes[2], bytes[3] };
            FieldWidthPixel = bytes[4];
            FieldHeightPixel = bytes[5];
        }

        public byte FieldIconNumber { get; private set; }

        public byte FieldIconType { get; private set; }

        public byte[] FieldIconSize { get; private set; }

        public byte FieldWidthPixel { get; private set; }

        public byte FieldHeightPixel { get; private set; }
    }

    public class ResponseIcon : Message
    {
        public ResponseIcon() : base(Type.Resp, 0x0F, 0) { }
    }

    public class ResponseAudioGroupDescription : Message
    {
        public ResponseAudioGroupDescription() : base(Type.Resp, 0x10, 0) { }
    }

    public class ResponseAudio : Message
    {
        public ResponseAudio() : base(Type.Resp, 0x11, 0) { }
    }

    public class ResponseFwVersionEx : Message
    {
        public ResponseFwVersionEx() : this(0, 0, 0, 0) { }

        public ResponseFwVersionEx(byte module, byte major, byte minor, byte revision) : base(Type.Resp, 0x12, 0, module, major, minor, revision) { }
    }

    public class ResponseHwVersionEx : Message
    {
        public ResponseHwVersionEx() : this(0, 0, 0, 0) { }

        public ResponseHwVersionEx(byte module, byte platform, byte major, byte minor) : base(Type.Resp, 0x13, 0, module, platform, major, minor) { }
    }

    public class ResponseFontGroupDescription : Message
    {
        public ResponseFontGroupDescription() : base(Type.Resp, 0x14, 0) { }
    }

    /// <summary>INFO: the number of characters of the font, 2 bytes.</summary>
    public class ResponseFont : Message
    {
        public ResponseFont() : base(Type.Resp, 0x15, 0, 0, 0) { }

        public FontInfoMD FfactoryInfoMD
        {
            // Builds a new object on each read from the first two INFO bytes, taken big-endian.
            get { return new FontInfoMD((ushort)InfoNumber(0, 2)); }
        }
    }

    /// <summary>INFO[0] up to 2: block information (Nfz); above: transfer unit (MasDatos).</summary>
    public class ResponseBlockSendFragment : Message
    {
        public ResponseBlockSendFragment() : base(Type.Resp, 0x16, 0, 0, 0, 0) { }

        public override object FactoryInfo
        {
            // The first INFO byte chooses the object: 0, 1 or 2 gives Nfz, anything above gives
            // MasDatos. Both are given the whole INFO array.
            get { return Info(0) <= 2 ? (object)new Nfz(FieldINFO) : new MasDatos(FieldINFO); }
        }
    }

    /// <summary>The device refused a segment: the host sends it again.</summary>
    public class NAckRegisterSegment : Message
    {
        /// <summary>
        /// No INFO at all: the registry matches this answer by its FT and FC alone.
        /// </summary>
        public NAckRegisterSegment() : base(Type.Resp, 0x17, 0) { }
    }
}
