/*
 * The link to a Pelsario device over a serial port.
 *
 * Framing on the line: STX (02) | LFC | LPD | FT | FC | PD | INFO | FCS | ETX (03). LFC and LPD
 * are the lengths of FC and PD, so the receiver can split the frame into its fields; INFO runs
 * up to the 2 FCS bytes. Between STX and ETX, a byte equal to STX, ETX or DLE (10) goes out as
 * DLE followed by the byte XOR 20.
 *
 * Sending is queued: SendMessage returns at once and a sending thread writes the frames in
 * order. A frame other than an ACK or a NACK is reported through OnDataSended and waits for its
 * ACK or NACK while SendRetryCount is above 0, being sent again each time the acknowledgement
 * does not come within the configured timeout; after the last try OnError reports
 * NotAcknowledged. Received frames are raised through OnDataReceived, from the receiving thread,
 * as the command class of their FT and FC; a frame whose FCS does not match is dropped and
 * reported as FrameCorrupted.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using System.Xml;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;

namespace Nit.Pelsario.Comm.Core
{
    public class Core
    {
        public const byte STX = 0x02;
        public const byte ETX = 0x03;
        public const byte DLE = 0x10;

        public enum Error
        {
            None,
            PortNotOpen,
            NotAcknowledged,
            FrameCorrupted,
            CommunicationFailed,
            SessionTimeout,
            UnexpectedMessage
        }

        public delegate void OnDataReceivedEventHandler(object msg);
        public delegate void OnDataSendedEventHandler(object msg);
        public delegate void OnErrorEventHandler(Error error);
        public delegate void OnBlockedMessagesEndSendingEventHandler(bool ok);
        public delegate void OnProgressStepsSendingEventHandler(int actualStep, int totalSteps);

        public event OnDataReceivedEventHandler OnDataReceived;
        public event OnDataSendedEventHandler OnDataSended;
        public event OnErrorEventHandler OnError;
        public event OnBlockedMessagesEndSendingEventHandler OnBlockedMessagesEndSending;
        public event OnProgressStepsSendingEventHandler OnProgressStepsSending;

        private readonly CommandStatus _status = new CommandStatus();
        private readonly AutoResetEvent _acknowledged = new AutoResetEvent(false);
        private BlockingCollection<Transfer> _queue = new BlockingCollection<Transfer>();
        private readonly object _logLock = new object();
        private SerialPort _port;
        private Thread _receiver;
        private Thread _sender;
        private volatile bool _running;
        private volatile bool _handling;
        private volatile bool _lastAckPositive;
        private string _logFile;

        // serial settings of the configuration's Communication element
        private int _baudRate = 9600;
        private int _dataBits = 8;
        private Parity _parity = Parity.None;
        private StopBits _stopBits = StopBits.One;
        private int _ackTimeout = 1000;

        internal Core()
        {
        }

        /// <summary>How many times a frame with no acknowledgement is sent again.</summary>
        public int SendRetryCount { get; set; }

        public bool IsConnected
        {
            get { return _port != null && _port.IsOpen; }
        }

        /// <summary>The state of the frame last sent.</summary>
        public CommandStatus CommandManager
        {
            get { return _status; }
        }

        /// <summary>
        /// Reads the configuration file's text: the serial settings of its Communication element
        /// (BaudRate, DataBits, Parity, StopBits, AckTimeout in ms) and its soft commands
        /// (command elements). Settings it does not give keep their values.
        /// </summary>
        public void SetupConfiguration(string xml)
        {
            if (string.IsNullOrEmpty(xml))
                return;

            XmlDocument doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(xml);
            XmlNode communication = doc.SelectSingleNode("//Communication");
            if (communication != null)
            {
                _baudRate = Setting(communication, "BaudRate", _baudRate, int.Parse);
                _dataBits = Setting(communication, "DataBits", _dataBits, int.Parse);
                _parity = Setting(communication, "Parity", _parity, s => (Parity)Enum.Parse(typeof(Parity), s));
                _stopBits = Setting(communication, "StopBits", _stopBits, s => (StopBits)Enum.Parse(typeof(StopBits), s));
                _ackTimeout = Setting(communication, "AckTimeout", _ackTimeout, int.Parse);
            }

            XmlNodeList commands = doc.SelectNodes("//command");
            CommandController.CommandsListSoft = commands.Count == 0 ? null :
                commands.Cast<XmlElement>().Select(c => new MessageSoft(c)).ToDictionary(c => c.Name, c => (IMessageSoft)c);
        }

        /// <summary>
        /// Opens the port with the configured settings and starts the link; with log set, the
        /// frames go to Nit.Pelsario.Comm.log beside the program.
        /// </summary>
        public bool Open(string portName, bool log)
        {
            Close();
            if (string.IsNullOrEmpty(portName))
                return false;

            _logFile = log ? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Nit.Pelsario.Comm.log") : null;
            try
            {
                _port = new SerialPort(portName, _baudRate, _parity, _dataBits, _stopBits) { ReadTimeout = 100 };
                _port.Open();
            }
            catch (Exception ex)
            {
                Log("open " + portName + " failed: " + ex.Message);
                _port = null;
                return false;
            }

            _running = true;
            _queue = new BlockingCollection<Transfer>();
            SerialPort port = _port;
            _receiver = new Thread(() => Receive(port)) { IsBackground = true, Name = "Pelsario receiver" };
            _sender = new Thread(Send) { IsBackground = true, Name = "Pelsario sender" };
            _receiver.Start();
            _sender.Start();
            Log("open " + portName);
            return true;
        }

        public bool Close()
        {
            if (_port == null)
                return true;

            _running = false;
            _queue.CompleteAdding();
            _acknowledged.Set();
            // the receiver is waited for while it reads; a handler of its frame may wait on the
            // thread that closes, so once in one it is left to stop when the handler returns
            if (Thread.CurrentThread != _receiver)
                while (!_receiver.Join(10) && !_handling)
                {
                }
            if (Thread.CurrentThread != _sender)
                _sender.Join();
            _port.Close();
            _port = null;
            _status.Pending = null;
            Log("closed");
            return true;
        }

        /// <summary>
        /// Queues a frame; it goes out after the frames queued before it.
        /// </summary>
        public void SendMessage(object msg)
        {
            Enqueue(new[] { (Message)msg }, false);
        }

        /// <summary>
        /// Sends a message split into frames of at most maxByte bytes, each waiting for its ACK;
        /// reports each step through OnProgressStepsSending and the end through
        /// OnBlockedMessagesEndSending.
        /// </summary>
        public void SendBlockedMessage(object msg, int maxByte)
        {
            Enqueue(Split((Message)msg, maxByte), true);
        }

        /// <summary>
        /// Drops the frames not sent yet.
        /// </summary>
        public void FlushQueueMessages()
        {
            Transfer dropped;
            while (_queue.TryTake(out dropped))
            {
            }
        }

        /// <summary>
        /// Closes the link when the program ends.
        /// </summary>
        public void ExitHandler()
        {
            Close();
        }

        /// <summary>
        /// The frames of a message too long for maxByte bytes: INFO in slices, each frame with the
        /// message's FT and FC and a PD of 5 bytes: 10 + PD[0], the frames still to come counting
        /// this one (16 bits), the slice's length (16 bits).
        /// </summary>
        public static Message[] Split(Message msg, int maxByte)
        {
            int overhead = 1 + msg.FieldFC.Length + 5 + 2;
            if (msg.ToByteArray().Length <= maxByte)
                return new[] { msg };
            if (maxByte <= overhead)
                throw new ArgumentException("The frame size " + maxByte + " leaves no room for the payload.");

            int slice = maxByte - overhead;
            int count = (msg.FieldINFO.Length + slice - 1) / slice;
            Message[] frames = new Message[count];
            for (int i = 0; i < count; i++)
            {
                byte[] info = msg.FieldINFO.Skip(i * slice).Take(slice).ToArray();
                int left = count - i;
                frames[i] = new Message
                {
                    FieldFT = msg.FieldFT,
                    FieldFC = msg.FieldFC,
                    FieldPD = new byte[] { (byte)(0x10 + (msg.FieldPD.Length > 0 ? msg.FieldPD[0] : 0)), (byte)(left >> 8), (byte)left, (byte)(info.Length >> 8), (byte)info.Length },
                    FieldINFO = info
                };
            }
            return frames;
        }

        /// <summary>
        /// The bytes that carry a frame on the line.
        /// </summary>
        public static byte[] Frame(Message msg)
        {
            List<byte> line = new List<byte> { STX };
            foreach (byte b in new[] { (byte)msg.FieldFC.Length, (byte)msg.FieldPD.Length }.Concat(msg.ToByteArray()))
            {
                if (b == STX || b == ETX || b == DLE)
                    line.AddRange(new[] { DLE, (byte)(b ^ 0x20) });
                else
                    line.Add(b);
            }
            line.Add(ETX);
            return line.ToArray();
        }

        /// <summary>
        /// The message of the bytes between STX and ETX (unescaped), null when they are not a
        /// whole frame or its FCS does not match.
        /// </summary>
        public static Message Unframe(byte[] body)
        {
            return body.Length < 5 ? null : Message.Parse(body.Skip(2).ToArray(), body[0], body[1]);
        }

        private void Enqueue(Message[] frames, bool blocked)
        {
            if (!IsConnected)
            {
                Raise(OnError, Error.PortNotOpen);
                return;
            }
            _queue.Add(new Transfer { Frames = frames, Blocked = blocked });
        }

        /// <summary>
        /// Frames queued together; those of a blocked message each wait for their ACK and report
        /// progress.
        /// </summary>
        private class Transfer
        {
            public Message[] Frames;
            public bool Blocked;
        }

        #region sending thread

        private void Send()
        {
            try
            {
                while (_running)
                {
                    Transfer transfer;
                    if (!_queue.TryTake(out transfer, 50))
                    {
                        Retransmit();
                        continue;
                    }

                    Message[] frames = transfer.Frames;
                    bool blocked = transfer.Blocked;
                    bool ok = true;
                    for (int i = 0; i < frames.Length && ok && _running; i++)
                    {
                        ok = Transmit(frames[i], SendRetryCount, blocked);
                        if (blocked)
                            Raise(OnProgressStepsSending, i + 1, frames.Length);
                    }
                    if (blocked && OnBlockedMessagesEndSending != null)
                        OnBlockedMessagesEndSending(ok);
                }
            }
            catch (InvalidOperationException)
            {
                // the queue was closed
            }
        }

        /// <summary>
        /// Writes a frame; one that needs an acknowledgement (with retries, or a block) waits for
        /// it, up to retries more tries. True when it went out and, if it waited, was acknowledged
        /// with an ACK.
        /// </summary>
        private bool Transmit(Message msg, int retries, bool wait)
        {
            bool isAck = IsAcknowledgement(msg);
            if (!isAck)
                _status.Pending = msg;

            for (int attempt = 0; attempt <= retries && _running; attempt++)
            {
                _acknowledged.Reset();
                if (!Write(msg))
                    return false;
                if (isAck)
                    return true;
                Raise(OnDataSended, msg);
                if (retries == 0 && !wait)
                    return true;
                if (_acknowledged.WaitOne(_ackTimeout) && _running)
                    return _lastAckPositive;
            }
            if (_running)
                Raise(OnError, Error.NotAcknowledged);
            return false;
        }

        /// <summary>
        /// Sends the frame waiting for acknowledgement again when the user asked for it.
        /// </summary>
        private void Retransmit()
        {
            Message pending = _status.Pending;
            if (!_status.ShouldRetransmit || pending == null)
                return;

            _status.ShouldRetransmit = false;
            Transmit(pending, Math.Max(_status.RetryCounter - 1, 0), true);
        }

        private bool Write(Message msg)
        {
            try
            {
                byte[] line = Frame(msg);
                _port.Write(line, 0, line.Length);
                Log("TX " + Message.Hex(line));
                return true;
            }
            catch (Exception ex)
            {
                Log("TX failed: " + ex.Message);
                Raise(OnError, Error.CommunicationFailed);
                return false;
            }
        }

        #endregion

        #region receiving thread

        private void Receive(SerialPort port)
        {
            List<byte> body = null;
            bool escaped = false;
            // the link of this receiver ends with its port, also when another opens meanwhile
            while (_running && port == _port)
            {
                int b;
                try
                {
                    b = port.ReadByte();
                }
                catch (TimeoutException)
                {
                    continue;
                }
                catch (Exception ex)
                {
                    if (_running && port == _port)
                    {
                        Log("RX failed: " + ex.Message);
                        Raise(OnError, Error.CommunicationFailed);
                    }
                    return;
                }

                if (b == STX)
                {
                    body = new List<byte>();
                    escaped = false;
                }
                else if (body == null)
                {
                    // outside a frame
                }
                else if (b == ETX)
                {
                    Received(body.ToArray());
                    body = null;
                }
                else if (b == DLE)
                {
                    escaped = true;
                }
                else
                {
                    body.Add(escaped ? (byte)(b ^ 0x20) : (byte)b);
                    escaped = false;
                }
            }
        }

        private void Received(byte[] body)
        {
            Log("RX " + Message.Hex(body));
            Message msg = Unframe(body);
            if (msg == null)
            {
                Raise(OnError, Error.FrameCorrupted);
                return;
            }

            // the acknowledgement is counted before the frame is handed on, so a handler that
            // takes its time (a dialog) does not leave the sender waiting; the frame stays pending
            // for IsInAck until the handlers are done
            bool isAck = IsAcknowledgement(msg);
            Message acknowledged = _status.Pending;
            if (isAck)
            {
                _lastAckPositive = msg is Ack || msg.FieldFC[0] == 1;
                _acknowledged.Set();
            }
            _handling = true;
            try
            {
                Raise(OnDataReceived, msg);
            }
            finally
            {
                _handling = false;
            }
            if (isAck)
                _status.Acknowledged(acknowledged);
        }

        #endregion

        /// <summary>
        /// An ACK or a NACK: an Execute frame with FC 01 or 00, or an Ack or Nack answer.
        /// </summary>
        public static bool IsAcknowledgement(Message msg)
        {
            return msg is Ack || msg is Nack ||
                   (msg.FieldFT == (byte)Message.Type.Execute && msg.FieldFC.Length > 0 && msg.FieldFC[0] <= 1);
        }

        private void Log(string line)
        {
            if (_logFile == null)
                return;
            lock (_logLock)
            {
                File.AppendAllText(_logFile, DateTime.Now.ToString("HH:mm:ss.fff ") + line + Environment.NewLine);
            }
        }

        private static T Setting<T>(XmlNode parent, string name, T current, Func<string, T> parse)
        {
            XmlNode node = parent.SelectSingleNode(name);
            return node == null || node.InnerText.Trim().Length == 0 ? current : parse(node.InnerText.Trim());
        }

        private void Raise(OnErrorEventHandler handler, Error error)
        {
            if (handler != null)
                handler(error);
        }

        private void Raise(OnDataReceivedEventHandler handler, Message msg)
        {
            if (handler != null)
                handler(msg);
        }

        private void Raise(OnDataSendedEventHandler handler, Message msg)
        {
            if (handler != null)
                handler(msg);
        }

        private void Raise(OnProgressStepsSendingEventHandler handler, int step, int total)
        {
            if (handler != null)
                handler(step, total);
        }
    }
}
