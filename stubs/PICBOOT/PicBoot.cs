// Stand-in for Microchip's PICBOOT host library, the native DLL that talks to the PIC18 serial
// bootloader and cannot load here. Managed code over System.IO.Ports, with only the members the
// project calls, in the signatures of its call sites. The callers pass the first element of a
// byte array by reference, as they did to the native library; the whole buffer is reached
// through a fixed pointer.
//
// Packets on the line: STX STX <payload> <checksum> ETX, with STX = 0x0F, ETX = 0x04 and
// DLE = 0x05; a payload or checksum byte equal to one of the three goes out as DLE <byte>. The
// checksum is the two's complement of the 8-bit sum of the payload. The bootloader answers in
// the same framing, its reply starting with the command byte.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;

namespace PICBOOT
{
    /// <summary>
    /// One read, write or verify request.
    /// </summary>
    public struct PIC
    {
        public byte BootCmd;
        /// <summary>Bytes to read or write.</summary>
        public byte BootDatLen;
        /// <summary>Device address (byte address divided by BytesPerAddr).</summary>
        public int BootAddr;
        /// <summary>Bytes in one write block; a write counts blocks, a read counts bytes.</summary>
        public byte BytesPerBlock;
        public byte BytesPerAddr;
        public short MaxRetrys;
    }

    /// <summary>
    /// The library's calls. Results below 0 are errors.
    /// </summary>
    public static unsafe class PicBoot
    {
        public const byte STX = 0x0F;
        public const byte ETX = 0x04;
        public const byte DLE = 0x05;

        public const short ERROR_GEN_READWRITE = -1;
        public const short ERROR_READ_TIMEOUT = -2;
        public const short ERROR_READ_LIMIT = -3;
        public const short ERROR_BAD_CHKSUM = -4;
        public const short ERROR_RETRY_LIMIT = -5;
        public const short ERROR_VERIFY_FAILED = -12;

        /// <summary>Reply timeout when OpenPIC is given none.</summary>
        public const int DEFAULT_TIMEOUT = 1000;

        private const int HEADER = 5;

        private static readonly Dictionary<int, SerialPort> _ports = new Dictionary<int, SerialPort>();
        private static int _nextHandle = 1;

        /// <summary>
        /// Opens the port (8N1); answers a handle above 0, or ERROR_GEN_READWRITE.
        /// </summary>
        public static int OpenPIC(string comPort, int bitRate, int readTimeOut)
        {
            try
            {
                SerialPort port = new SerialPort(comPort, bitRate > 0 ? bitRate : 9600, Parity.None, 8, StopBits.One);
                port.ReadTimeout = readTimeOut > 0 ? readTimeOut : DEFAULT_TIMEOUT;
                port.Open();
                lock (_ports)
                {
                    _ports[_nextHandle] = port;
                    return _nextHandle++;
                }
            }
            catch (Exception)
            {
                return ERROR_GEN_READWRITE;
            }
        }

        public static short ClosePIC(int hComPort)
        {
            SerialPort port;
            lock (_ports)
            {
                if (!_ports.TryGetValue(hComPort, out port))
                    return ERROR_GEN_READWRITE;
                _ports.Remove(hComPort);
            }
            port.Close();
            return 1;
        }

        /// <summary>
        /// Sends the first numOfBytes bytes of the buffer as one packet and puts the reply's
        /// payload, at most numOfBytesLim bytes, at the start of the same buffer. Answers the
        /// reply's length.
        /// </summary>
        public static short SendGetPacket(int hComPort, ref byte packetData, short numOfBytes, short numOfBytesLim, short numOfRetrys)
        {
            fixed (byte* buffer = &packetData)
            {
                byte[] request = new byte[numOfBytes];
                for (int i = 0; i < numOfBytes; i++)
                    request[i] = buffer[i];

                byte[] reply;
                short result = Exchange(hComPort, request, numOfBytesLim, numOfRetrys, out reply);
                if (result < 0)
                    return result;

                for (int i = 0; i < reply.Length; i++)
                    buffer[i] = reply[i];
                return (short)reply.Length;
            }
        }

        /// <summary>
        /// Reads BootDatLen bytes from BootAddr with the read command BootCmd into memData.
        /// </summary>
        public static short ReadPIC(int hComPort, ref PIC pic, ref byte memData)
        {
            byte[] data;
            short result = Read(hComPort, pic, out data);
            if (result < 0)
                return result;

            fixed (byte* buffer = &memData)
            {
                for (int i = 0; i < data.Length; i++)
                    buffer[i] = data[i];
            }
            return result;
        }

        /// <summary>
        /// Writes BootDatLen bytes of memData at BootAddr with the write command BootCmd.
        /// </summary>
        public static short WritePIC(int hComPort, ref PIC pic, ref byte memData)
        {
            byte[] request = Header(pic, pic.BootDatLen / Math.Max((int)pic.BytesPerBlock, 1), pic.BootDatLen);
            fixed (byte* buffer = &memData)
            {
                for (int i = 0; i < pic.BootDatLen; i++)
                    request[HEADER + i] = buffer[i];
            }

            byte[] reply;
            short result = Exchange(hComPort, request, byte.MaxValue, pic.MaxRetrys, out reply);
            return result < 0 ? result : (short)pic.BootDatLen;
        }

        /// <summary>
        /// Reads back with the read command BootCmd and compares with memData: ERROR_VERIFY_FAILED
        /// when a byte differs.
        /// </summary>
        public static short VerifyPIC(int hComPort, ref PIC pic, ref byte memData)
        {
            byte[] data;
            short result = Read(hComPort, pic, out data);
            if (result < 0)
                return result;

            fixed (byte* buffer = &memData)
            {
                for (int i = 0; i < data.Length; i++)
                {
                    if (buffer[i] != data[i])
                        return ERROR_VERIFY_FAILED;
                }
            }
            return result;
        }

        #region Packets

        /// <summary>
        /// Writes one packet in the bootloader's framing.
        /// </summary>
        public static void WritePacket(SerialPort port, byte[] payload)
        {
            List<byte> frame = new List<byte> { STX, STX };
            byte sum = 0;
            foreach (byte b in payload)
            {
                AddEscaped(frame, b);
                sum += b;
            }
            AddEscaped(frame, (byte)-sum);
            frame.Add(ETX);
            port.Write(frame.ToArray(), 0, frame.Count);
        }

        /// <summary>
        /// Reads the next packet: answers its payload, or ERROR_READ_TIMEOUT, ERROR_READ_LIMIT or
        /// ERROR_BAD_CHKSUM. A new STX STX inside a packet starts it again.
        /// </summary>
        public static short ReadPacket(SerialPort port, int limit, out byte[] payload)
        {
            payload = null;
            List<byte> data = new List<byte>();
            try
            {
                int previous = -1;
                int b;
                // wait for the start
                while (!((b = port.ReadByte()) == STX && previous == STX))
                    previous = b;

                while ((b = port.ReadByte()) != ETX)
                {
                    if (b == STX)
                    {
                        data.Clear();
                        continue;
                    }
                    if (b == DLE)
                        b = port.ReadByte();
                    if (data.Count > limit)
                        return ERROR_READ_LIMIT;
                    data.Add((byte)b);
                }
            }
            catch (TimeoutException)
            {
                return ERROR_READ_TIMEOUT;
            }

            byte sum = 0;
            foreach (byte d in data)
                sum += d;
            if (data.Count == 0 || sum != 0)
                return ERROR_BAD_CHKSUM;

            data.RemoveAt(data.Count - 1);
            payload = data.ToArray();
            return (short)payload.Length;
        }

        private static void AddEscaped(List<byte> frame, byte b)
        {
            if (b == STX || b == ETX || b == DLE)
                frame.Add(DLE);
            frame.Add(b);
        }

        private static byte[] Header(PIC pic, int count, int dataLength)
        {
            byte[] request = new byte[HEADER + dataLength];
            request[0] = pic.BootCmd;
            request[1] = (byte)count;
            request[2] = (byte)pic.BootAddr;
            request[3] = (byte)(pic.BootAddr >> 8);
            request[4] = (byte)(pic.BootAddr >> 16);
            return request;
        }

        private static short Read(int hComPort, PIC pic, out byte[] data)
        {
            data = null;
            byte[] reply;
            short result = Exchange(hComPort, Header(pic, pic.BootDatLen, 0), HEADER + pic.BootDatLen, pic.MaxRetrys, out reply);
            if (result < 0)
                return result;
            if (reply.Length < HEADER + pic.BootDatLen)
                return ERROR_READ_LIMIT;

            data = new byte[pic.BootDatLen];
            Array.Copy(reply, HEADER, data, 0, data.Length);
            return (short)data.Length;
        }

        /// <summary>
        /// Sends a request and waits for its reply, trying again on a timeout or a bad checksum.
        /// </summary>
        private static short Exchange(int hComPort, byte[] request, int limit, int retries, out byte[] reply)
        {
            reply = null;
            SerialPort port;
            lock (_ports)
            {
                if (!_ports.TryGetValue(hComPort, out port))
                    return ERROR_GEN_READWRITE;
            }

            try
            {
                for (int attempt = 0; attempt < retries; attempt++)
                {
                    port.DiscardInBuffer();
                    WritePacket(port, request);
                    short result = ReadPacket(port, limit, out reply);
                    if (result != ERROR_READ_TIMEOUT && result != ERROR_BAD_CHKSUM)
                        return result;
                }
            }
            catch (IOException)
            {
                return ERROR_GEN_READWRITE;
            }
            catch (InvalidOperationException)
            {
                return ERROR_GEN_READWRITE;
            }
            return ERROR_RETRY_LIMIT;
        }

        #endregion
    }
}
