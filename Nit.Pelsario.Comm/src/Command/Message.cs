using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Nit.Pelsario.Comm.CommandManager;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// A frame: FT (1 byte) | FC (function code) | PD (parameter data) | INFO (payload) | FCS
    /// (2 bytes, CRC-16/X.25 of the bytes before it, high byte first). The concrete classes give
    /// FT, FC and the PD size of their command, and read their own fields out of PD and INFO.
    /// </summary>
    public class Message : IMessage, IParse
    {
        /// <summary>
        /// Frame types; the protocol code uses both spellings.
        /// </summary>
        public enum Type : byte
        {
            Execute = 125,
            EXECUTE = 125,
            Ask = 126,
            ASK = 126,
            Resp = 127,
            RESPONSE = 127
        }

        private string _name;
        private byte[] _fc = new byte[0];
        private byte[] _pd = new byte[0];
        private byte[] _info = new byte[0];

        public Message()
        {
        }

        /// <summary>
        /// A command of the given type and function code, with pdLength zero bytes of PD and the
        /// given payload.
        /// </summary>
        protected Message(Type type, byte fc, int pdLength, params byte[] info)
        {
            FieldFT = (byte)type;
            FieldFC = new byte[] { fc };
            FieldPD = new byte[pdLength];
            FieldINFO = info;
        }

        [Category("Frame")]
        public byte FieldFT { get; set; }

        [Category("Frame")]
        public byte[] FieldFC
        {
            get { return _fc; }
            set { _fc = value ?? new byte[0]; }
        }

        [Category("Frame")]
        public byte[] FieldPD
        {
            get { return _pd; }
            set { _pd = value ?? new byte[0]; }
        }

        [Category("Frame")]
        public byte[] FieldINFO
        {
            get { return _info; }
            set { _info = value ?? new byte[0]; }
        }

        private byte[] _fcs;

        [Category("Frame")]
        public byte[] FieldFCS
        {
            get
            {
                if (_fcs == null)
                    CalculateFCS();
                return _fcs;
            }
        }

        [Browsable(false)]
        public virtual object FactoryInfo
        {
            get { return null; }
        }

        /// <summary>
        /// The command name: the class name unless the command was registered under another.
        /// </summary>
        [Browsable(false)]
        public string Name
        {
            get { return _name ?? GetType().Name; }
            set { _name = value; }
        }

        /// <summary>
        /// Computes the FCS of the current fields into FieldFCS.
        /// </summary>
        public void CalculateFCS()
        {
            CalculateFCS(Body());
        }

        public byte[] ToByteArray()
        {
            byte[] body = Body();
            CalculateFCS(body);
            return body.Concat(_fcs).ToArray();
        }

        private void CalculateFCS(byte[] body)
        {
            ushort fcs = Crc16(body);
            _fcs = new byte[] { (byte)(fcs >> 8), (byte)fcs };
        }

        public object Clone()
        {
            Message copy = (Message)MemberwiseClone();
            copy._fc = (byte[])_fc.Clone();
            copy._pd = (byte[])_pd.Clone();
            copy._info = (byte[])_info.Clone();
            return copy;
        }

        public override string ToString()
        {
            return Name;
        }

        public string ToString(int nameWidth, int infoBytes)
        {
            return string.Format("{0} FT={1:X2} FC={2} PD={3} INFO={4}{5}", Name.PadRight(nameWidth), FieldFT, Hex(FieldFC), Hex(FieldPD),
                                 Hex(FieldINFO.Take(infoBytes)), FieldINFO.Length > infoBytes ? "..." : string.Empty);
        }

        /// <summary>
        /// The frame of the given bytes (FT | FC | PD | INFO | FCS, the lengths of FC and PD
        /// given), as the registered command of its FT and FC, or as a plain Message when no
        /// command has them. Null when the FCS does not match.
        /// </summary>
        public static Message Parse(byte[] frame, int fcLength, int pdLength)
        {
            int infoLength = frame.Length - 1 - fcLength - pdLength - 2;
            if (infoLength < 0)
                return null;

            byte[] fc = frame.Skip(1).Take(fcLength).ToArray();
            Message prototype = CommandController.Find(frame[0], fc);
            Message message = prototype != null ? (Message)prototype.Clone() : new Message();
            message.FieldFT = frame[0];
            message.FieldFC = fc;
            message.FieldPD = frame.Skip(1 + fcLength).Take(pdLength).ToArray();
            message.FieldINFO = frame.Skip(1 + fcLength + pdLength).Take(infoLength).ToArray();
            message.CalculateFCS();
            return message.FieldFCS.SequenceEqual(frame.Skip(frame.Length - 2)) ? message : null;
        }

        #region helpers for the concrete commands

        /// <summary>Byte i of INFO, 0 past its end.</summary>
        protected byte Info(int i)
        {
            return i < FieldINFO.Length ? FieldINFO[i] : (byte)0;
        }

        /// <summary>The big-endian number in INFO[start .. start+count-1].</summary>
        protected uint InfoNumber(int start, int count)
        {
            uint value = 0;
            for (int i = 0; i < count; i++)
                value = (value << 8) | Info(start + i);
            return value;
        }

        /// <summary>INFO[start .. start+count-1], cut at its end.</summary>
        protected byte[] InfoBytes(int start, int count)
        {
            return FieldINFO.Skip(start).Take(count).ToArray();
        }

        internal static string Hex(IEnumerable<byte> bytes)
        {
            return string.Join(" ", bytes.Select(b => b.ToString("X2")));
        }

        #endregion

        private byte[] Body()
        {
            return new[] { FieldFT }.Concat(FieldFC).Concat(FieldPD).Concat(FieldINFO).ToArray();
        }

        /// <summary>
        /// CRC-16/X.25, the frame check sequence of HDLC.
        /// </summary>
        private static ushort Crc16(byte[] data)
        {
            ushort crc = 0xFFFF;
            foreach (byte b in data)
            {
                crc ^= b;
                for (int i = 0; i < 8; i++)
                    crc = (crc & 1) != 0 ? (ushort)((crc >> 1) ^ 0x8408) : (ushort)(crc >> 1);
            }
            return (ushort)~crc;
        }
    }
}
