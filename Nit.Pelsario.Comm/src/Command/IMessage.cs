namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// A frame of the Pelsario protocol: FT | FC | PD | INFO | FCS.
    /// </summary>
    public interface IMessage
    {
        /// <summary>Frame type: see Message.Type.</summary>
        byte FieldFT { get; }

        /// <summary>Parameter data.</summary>
        byte[] FieldPD { get; }

        /// <summary>Payload.</summary>
        byte[] FieldINFO { get; set; }

        /// <summary>What the payload carries, read by the message's own class (null for most).</summary>
        object FactoryInfo { get; }

        /// <summary>The command name, the key of the command in CommandController.CommandsList.</summary>
        string ToString();

        /// <summary>The name and the fields in hex, the name padded to nameWidth and the payload cut after infoBytes bytes.</summary>
        string ToString(int nameWidth, int infoBytes);

        /// <summary>The frame as it goes on the line: FT | FC | PD | INFO | FCS.</summary>
        byte[] ToByteArray();

        object Clone();
    }

    /// <summary>
    /// The fields a frame is parsed into.
    /// </summary>
    public interface IParse
    {
        byte FieldFT { get; }

        byte[] FieldFC { get; set; }

        byte[] FieldPD { get; set; }
    }
}
