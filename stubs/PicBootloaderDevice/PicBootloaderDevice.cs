// Stand-in for a device: a PIC18 in serial bootloader mode, on the other end of a serial line.
// It keeps a memory image (program memory with the user ID, configuration and device ID spaces,
// and the data EEPROM) and answers the bootloader's commands on it, so what is written can be
// read and verified back. Packets are framed as the PICBOOT stand-in frames them.
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading;
using PICBOOT;

namespace PicBootloaderDevice
{
    public class PicBootloaderDevice
    {
        public const byte RD_VER = 0x00;
        public const byte RD_FLASH = 0x01;
        public const byte WT_FLASH = 0x02;
        public const byte ER_FLASH = 0x03;
        public const byte RD_EEDATA = 0x04;
        public const byte WT_EEDATA = 0x05;

        /// <summary>Bytes of one flash write block and of one erase block (PIC18F452).</summary>
        public const int WRITE_BLOCK = 8;
        public const int ERASE_BLOCK = 64;

        private readonly Dictionary<int, byte> _program = new Dictionary<int, byte>();
        private readonly Dictionary<int, byte> _eeprom = new Dictionary<int, byte>();
        private readonly SerialPort _port;
        private readonly byte _major;
        private readonly byte _minor;
        private Thread _thread;
        private volatile bool _running;

        /// <summary>
        /// A device on the given port, answering the given bootloader version.
        /// </summary>
        public PicBootloaderDevice(string portName, byte major, byte minor)
        {
            _port = new SerialPort(portName, 9600, Parity.None, 8, StopBits.One);
            _port.ReadTimeout = 200;
            _major = major;
            _minor = minor;
        }

        /// <summary>Called with the payload of each packet the device has answered.</summary>
        public event Action<byte[]> PacketHandled;

        public byte ProgramMemory(int address)
        {
            return Read(_program, address);
        }

        public byte EEPROM(int address)
        {
            return Read(_eeprom, address);
        }

        public void Start()
        {
            _port.Open();
            _running = true;
            _thread = new Thread(Run) { IsBackground = true };
            _thread.Start();
        }

        public void Stop()
        {
            _running = false;
            _thread.Join();
            _port.Close();
        }

        private void Run()
        {
            while (_running)
            {
                byte[] packet;
                if (PicBoot.ReadPacket(_port, byte.MaxValue + 5, out packet) <= 0)
                    continue;

                byte[] reply = Answer(packet);
                if (reply == null)
                    continue;
                PicBoot.WritePacket(_port, reply);
                if (PacketHandled != null)
                    PacketHandled(packet);
            }
        }

        private byte[] Answer(byte[] packet)
        {
            if (packet[0] == RD_VER)
                return new byte[] { RD_VER, 2, _minor, _major };
            if (packet.Length < 5)
                return null;

            int count = packet[1];
            int address = packet[2] | (packet[3] << 8) | (packet[4] << 16);
            switch (packet[0])
            {
                case RD_FLASH:
                case RD_EEDATA:
                    byte[] reply = new byte[5 + count];
                    Array.Copy(packet, reply, 5);
                    for (int i = 0; i < count; i++)
                        reply[5 + i] = Read(packet[0] == RD_FLASH ? _program : _eeprom, address + i);
                    return reply;
                case WT_FLASH:
                    // flash cells can only be cleared by a write: the new bytes are ANDed in
                    for (int i = 0; i < count * WRITE_BLOCK && 5 + i < packet.Length; i++)
                        _program[address + i] = (byte)(Read(_program, address + i) & packet[5 + i]);
                    return new byte[] { WT_FLASH };
                case ER_FLASH:
                    int start = address - address % ERASE_BLOCK;
                    for (int i = 0; i < count * ERASE_BLOCK; i++)
                        _program.Remove(start + i);
                    return new byte[] { ER_FLASH };
                case WT_EEDATA:
                    for (int i = 0; i < count && 5 + i < packet.Length; i++)
                        _eeprom[address + i] = packet[5 + i];
                    return new byte[] { WT_EEDATA };
                default:
                    return null;
            }
        }

        private static byte Read(Dictionary<int, byte> memory, int address)
        {
            byte value;
            return memory.TryGetValue(address, out value) ? value : (byte)0xFF;
        }

        /// <summary>
        /// PicBootloaderDevice PORT [MAJOR.MINOR]: plays the device on PORT until it is stopped,
        /// printing each command it answers.
        /// </summary>
        public static void Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: PicBootloaderDevice PORT [MAJOR.MINOR]");
                Environment.Exit(2);
            }
            string[] version = (args.Length > 1 ? args[1] : "250.4").Split('.');
            PicBootloaderDevice device = new PicBootloaderDevice(args[0], byte.Parse(version[0]), byte.Parse(version[1]));
            device.PacketHandled += packet => Console.WriteLine("command {0:X2}: {1}", packet[0], BitConverter.ToString(packet));
            device.Start();
            Console.WriteLine("PIC18 bootloader {0}.{1} on {2}", version[0], version[1], args[0]);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
