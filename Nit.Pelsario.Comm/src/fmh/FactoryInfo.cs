namespace fmh
{
    /// <summary>
    /// Block information of a block-send fragment (type 0 to 2): the type and the block number.
    /// </summary>
    public class Nfz
    {
        public Nfz(byte[] info)
        {
            FieldType = info.Length > 0 ? info[0] : (byte)0;
            FieldBlock = info.Length > 2 ? (ushort)((info[1] << 8) | info[2]) : (ushort)0;
        }

        public byte FieldType { get; private set; }

        public ushort FieldBlock { get; private set; }

        public string ToString(int nameWidth, int valueWidth)
        {
            return "Nfz".PadRight(nameWidth) + string.Format(" TYPE={0} BLOCK={1}", FieldType, FieldBlock).PadRight(valueWidth);
        }
    }

    /// <summary>
    /// Transfer unit of a block-send fragment (type above 2): the largest block the device takes.
    /// </summary>
    public class MasDatos
    {
        public MasDatos(byte[] info)
        {
            FieldMtu = info.Length > 2 ? (ushort)((info[1] << 8) | info[2]) : (ushort)0;
        }

        public ushort FieldMtu { get; private set; }

        public string ToString(int nameWidth, int valueWidth)
        {
            return "MasDatos".PadRight(nameWidth) + string.Format(" MTU={0}", FieldMtu).PadRight(valueWidth);
        }
    }

    /// <summary>
    /// Description of the font of a ResponseFont: the number of its characters.
    /// </summary>
    public class FontInfoMD
    {
        public FontInfoMD(ushort numberOfCharacters)
        {
            FieldNumberOfCharacters = numberOfCharacters;
        }

        public ushort FieldNumberOfCharacters { get; private set; }
    }
}
