using System.Drawing;

namespace Nit.Pelsario.Comm.Command
{
    // Commands of the host (FT Execute), and the acknowledgements both sides send. An Execute
    // frame with FC 01 is an ACK and one with FC 00 a NACK; their PD[0] and INFO[0] set to 1 make
    // an "ACK-continue".

    /// <summary>How a frame is shown to the user.</summary>
    public class MessageToken
    {
        public MessageToken(Color colorCommand)
        {
            ColorCommand = colorCommand;
        }

        public Color ColorCommand { get; private set; }
    }

    /// <summary>Acknowledgement; as a device answer it is a Response with FC A1.</summary>
    public class Ack : Message
    {
        public Ack() : base(Type.Resp, 0xA1, 1, 0) { }

        protected Ack(Type type, byte fc) : base(type, fc, 1, 0) { }

        public MessageToken TokenSpecifiedMessage
        {
            get { return new MessageToken(Color.Green); }
        }
    }

    /// <summary>Negative acknowledgement; as a device answer it is a Response with FC A0.</summary>
    public class Nack : Message
    {
        public Nack() : base(Type.Resp, 0xA0, 1, 0) { }

        protected Nack(Type type, byte fc) : base(type, fc, 1, 0) { }

        public MessageToken TokenSpecifiedMessage
        {
            get { return new MessageToken(Color.Red); }
        }
    }

    public class ExecuteAck : Ack
    {
        public ExecuteAck() : base(Type.Execute, 0x01) { }
    }

    public class ExecuteNack : Nack
    {
        public ExecuteNack() : base(Type.Execute, 0x00) { }
    }

    public class ExecuteTryConnection : Message
    {
        public ExecuteTryConnection() : base(Type.Execute, 0x02, 0) { }
    }

    public class ExecuteInit : Message
    {
        public ExecuteInit() : base(Type.Execute, 0x03, 0) { }
    }

    public class ExecuteTestVideo : Message
    {
        public ExecuteTestVideo() : base(Type.Execute, 0x04, 0) { }
    }

    public class ExecuteShowState : Message
    {
        public ExecuteShowState() : base(Type.Execute, 0x05, 0) { }
    }

    public class ExecuteMuteVolume : Message
    {
        public ExecuteMuteVolume() : base(Type.Execute, 0x06, 0) { }
    }

    /// <summary>
    /// A command known by its name only (text, icons, audio): PD[0] a type byte, then the payload
    /// length, 16 bits, or 32 bits with a PD of 5 bytes.
    /// </summary>
    public class Execute : Message
    {
        public Execute(string name, byte fc, int pdLength) : base(Type.Execute, fc, pdLength)
        {
            Name = name;
        }
    }

    /// <summary>One glyph of a font: INFO is the Unicode code, height, width, height, then the bits.</summary>
    public class ExecuteFontChar : Message
    {
        public ExecuteFontChar() : base(Type.Execute, 0x69, 3)
        {
            FieldPD[0] = 5;
        }
    }
}
