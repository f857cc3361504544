/*
 * Tests the Pelsario device library in two ways: the bytes of single messages, and live exchanges
 * over a pair of serial ports supplied by SerialPairFixture. The frame tests build Message
 * subclasses, compare their bytes, and feed ToByteArray output back into Message.Parse. The
 * communication tests open a Core on each port, hook BlockingCollections to the Core events, and
 * wait on Take so that a missing frame fails the test after five seconds instead of hanging it.
 * Each test closes its Cores in finally so that the ports are free for the next test in the
 * "Pelsario" collection.
 */
using System;
using System.Collections.Concurrent;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Xunit;

namespace CalraVia.Tests
{
    using Core = Nit.Pelsario.Comm.Core.Core;

    /// <summary>
    /// The harness's device library: the frames.
    /// </summary>
    public class PelsarioFrameTests
    {
        [Fact]
        public void Frame_HasItsFieldsAndTheirFcs()
        {
            // Each field is ASCII digits ("1", "2", "34", "56789"), so FT, FC, PD and INFO laid
            // end to end spell "123456789", followed by the two FCS bytes, high byte first.
            Message message = new Message { FieldFT = 0x31, FieldFC = new byte[] { 0x32 }, FieldPD = new byte[] { 0x33, 0x34 }, FieldINFO = Encoding.ASCII.GetBytes("56789") };
            // CRC-16/X.25 of "123456789" is 906E
            Assert.Equal(Encoding.ASCII.GetBytes("123456789").Concat(new byte[] { 0x90, 0x6E }), message.ToByteArray());

            // Only the first five bytes are compared, which leaves out the FCS; the three
            // constructor arguments follow the two type bytes in order.
            Assert.Equal(new byte[] { 0x7F, 0x02, 3, 4, 54 }, new ResponseFwVersion(3, 4, 54).ToByteArray().Take(5));
            // The same comparison for ExecuteFontChar, whose defaults give the three bytes after
            // its type bytes.
            Assert.Equal(new byte[] { 0x7D, 0x69, 5, 0, 0 }, new ExecuteFontChar().ToByteArray().Take(5));
            // the line carries the lengths of FC and PD and escapes its control bytes
            Assert.Equal(new byte[] { Core.STX, 1, 0, 0x7F, 0x10, 0x22, 0x10, 0x22, 4, 54 }, Core.Frame(new ResponseFwVersion(2, 4, 54)).Take(10));
        }

        /// <summary>
        /// Parse takes the raw bytes and the lengths of FC and PD, here 1 and 0. It should return
        /// the matching command class, or null when the FCS does not match.
        /// </summary>
        [Fact]
        public void Parse_GivesTheCommandOfTheFrameOrRefusesABadFcs()
        {
            byte[] frame = new ResponseFwVersion(3, 4, 54).ToByteArray();
            ResponseFwVersion version = Assert.IsType<ResponseFwVersion>(Message.Parse(frame, 1, 0));
            Assert.Equal(new byte[] { 3, 4, 54 }, new[] { version.MajorVersionFW, version.MinorVersionFW, version.RevisionCountFW });

            // This ack carries a one-byte PD, so Parse is told 1 and 1, and its INFO byte has to
            // survive the round trip.
            ExecuteAck ackContinue = Assert.IsType<ExecuteAck>(Message.Parse(new ExecuteAck { FieldPD = new byte[] { 1 }, FieldINFO = new byte[] { 1 } }.ToByteArray(), 1, 1));
            Assert.Equal(new byte[] { 1 }, ackContinue.FieldINFO);

            // An FC that no command class claims still parses, as a plain Message rather than
            // null.
            Assert.Equal(typeof(Message), Message.Parse(new Message { FieldFT = 0x7D, FieldFC = new byte[] { 0xEE } }.ToByteArray(), 1, 0).GetType());

            // Flipping a byte after serialisation leaves the stored FCS stale, so the frame must
            // be refused.
            frame[2] ^= 0xFF;
            Assert.Null(Message.Parse(frame, 1, 0));
        }
    }

    /// <summary>
    /// The harness's device library: two ends of a serial cable talking through it.
    /// </summary>
    [Collection("Pelsario")]
    public class PelsarioCommTests
    {
        /// <summary>
        /// Each Core gets 115200 baud and a 300 ms ack timeout, short enough that the retry tests
        /// finish in about a second.
        /// </summary>
        private const string FastAcks = "<PELSARIO><Communication><BaudRate>115200</BaudRate><AckTimeout>300</AckTimeout></Communication></PELSARIO>";
        private readonly SerialPairFixture _pair;

        public PelsarioCommTests(SerialPairFixture pair)
        {
            _pair = pair;
        }

        /// <summary>A Core on each end: the process's own on COM1, a second one on COM2.</summary>
        private Core[] OpenBoth()
        {
            Core host = CoreFactory.GetCore();
            Core device = new Core();
            // Both Cores are configured before Open, so the fast ack timeout applies from the
            // first frame.
            foreach (Core core in new[] { host, device })
                core.SetupConfiguration(FastAcks);
            Assert.True(host.Open(_pair.Port1, false));
            Assert.True(device.Open(_pair.Port2, false));
            return new[] { host, device };
        }

        private static T Take<T>(BlockingCollection<T> items)
        {
            T item;
            // The message names the failure when the five-second wait runs out.
            Assert.True(items.TryTake(out item, 5000), "nothing arrived");
            return item;
        }

        [Fact]
        public void TwoCores_ExchangeAnAskItsAckAndItsResponse()
        {
            Core[] cores = OpenBoth();
            try
            {
                var atHost = new BlockingCollection<object>();
                var atDevice = new BlockingCollection<object>();
                // The handlers only queue what arrives, so the asserts run on the test thread.
                cores[0].OnDataReceived += atHost.Add;
                cores[1].OnDataReceived += atDevice.Add;
                cores[0].SendRetryCount = 1;

                cores[0].SendMessage(new AskFwVersion());
                Assert.IsType<AskFwVersion>(Take(atDevice));
                // The device answers in the order the host expects: the ack first, then the
                // response that carries the data.
                cores[1].SendMessage(new ExecuteAck());
                cores[1].SendMessage(new ResponseFwVersion(3, 4, 54));

                Assert.IsType<ExecuteAck>(Take(atHost));
                Assert.Equal(54, Assert.IsType<ResponseFwVersion>(Take(atHost)).RevisionCountFW);
                // Once the ack has arrived, the host no longer counts itself as waiting for an ack
                // to an Ask.
                Assert.False(cores[0].CommandManager.IsInAck(new[] { Message.Type.Ask }));
            }
            finally
            {
                cores[0].Close();
                cores[1].Close();
            }
        }

        /// <summary>
        /// The peer is a bare SerialPort that never answers, so every try runs into the 300 ms ack
        /// timeout.
        /// </summary>
        [Fact]
        public void UnacknowledgedFrame_IsSentAgainThenReported()
        {
            Core host = CoreFactory.GetCore();
            host.SetupConfiguration(FastAcks);
            using (SerialPort peer = new SerialPort(_pair.Port2, 115200) { ReadTimeout = 2000 })
            {
                peer.Open();
                Assert.True(host.Open(_pair.Port1, false));
                try
                {
                    var sent = new BlockingCollection<object>();
                    var errors = new BlockingCollection<Core.Error>();
                    host.OnDataSended += sent.Add;
                    host.OnError += errors.Add;
                    host.SendRetryCount = 2;

                    host.SendMessage(new AskHwVersion());
                    Assert.Equal(Core.Error.NotAcknowledged, Take(errors));
                    // A retry count of 2 gives three sends: the first one and two retries, each
                    // raising OnDataSended.
                    Assert.Equal(3, sent.Count);
                    int framesOnTheLine = 0;
                    // Counting ETX bytes counts frames, because Core escapes the control bytes
                    // inside a frame, as the frame test shows.
                    while (peer.BytesToRead > 0)
                        framesOnTheLine += peer.ReadByte() == Core.ETX ? 1 : 0;
                    Assert.Equal(3, framesOnTheLine);
                    // The test expects the host to stay in the ack state after it has given up.
                    Assert.True(host.CommandManager.IsInAck(new[] { Message.Type.Ask }));

                    // a frame spoilt on the line is refused
                    byte[] line = Core.Frame(new ResponseHwVersion(1, 1, 0));
                    // One flipped bit in the frame body makes its FCS wrong, and the error is
                    // reported through OnError.
                    line[5] ^= 0x01;
                    peer.Write(line, 0, line.Length);
                    Assert.Equal(Core.Error.FrameCorrupted, Take(errors));
                }
                finally
                {
                    host.Close();
                }
            }
        }

        [Fact]
        public void Ack_IsCountedAndCloseEndsWhileTheReceiveHandlerIsBusy()
        {
            Core[] cores = OpenBoth();
            using (ManualResetEventSlim busy = new ManualResetEventSlim(false), release = new ManualResetEventSlim(false))
            {
                // This is set inside the handler, while the ack is still being delivered.
                bool inAck = false;
                // the host's handler holds the ACK as a dialog would
                Core.OnDataReceivedEventHandler hold = msg =>
                {
                    inAck = cores[0].CommandManager.IsInAck(new[] { Message.Type.Ask });
                    busy.Set();
                    // The five-second limit keeps a failing test from hanging the handler forever.
                    release.Wait(5000);
                };
                cores[0].OnDataReceived += hold;
                try
                {
                    var sent = new BlockingCollection<object>();
                    var errors = new BlockingCollection<Core.Error>();
                    // The device acknowledges every message it receives.
                    cores[1].OnDataReceived += msg => cores[1].SendMessage(new ExecuteAck());
                    cores[0].OnDataSended += sent.Add;
                    cores[0].OnError += errors.Add;
                    cores[0].SendRetryCount = 2;

                    cores[0].SendMessage(new AskFwVersion());
                    Assert.True(busy.Wait(5000));
                    // three tries of 300 ms would have run out here
                    Core.Error error;
                    // 1200 ms is longer than three tries of 300 ms each (900 ms), so a timer still
                    // running during the handler would already have reported NotAcknowledged.
                    Assert.False(errors.TryTake(out error, 1200), "reported " + error);
                    Assert.Single(sent);
                    Assert.True(inAck);

                    // the close does not wait for the handler, which may be waiting on the closing thread
                    Assert.True(Task.Run(() => cores[0].Close()).Wait(2000), "the close waited for the handler");
                }
                finally
                {
                    // The release comes first so that the held handler returns. The host comes
                    // from CoreFactory and may be handed out again, so the handler is also
                    // removed.
                    release.Set();
                    cores[0].Close();
                    cores[0].OnDataReceived -= hold;
                    cores[1].Close();
                }
            }
        }

        [Fact]
        public void Session_SendsItsFramesAndWaitsForTheExpectedOnes()
        {
            Core[] cores = OpenBoth();
            try
            {
                // the device stand-in: acknowledges each ask and answers it
                cores[1].OnDataReceived += msg =>
                {
                    // Only AskHwVersion is answered, which lets the second session get no reply.
                    if (msg is AskHwVersion)
                    {
                        cores[1].SendMessage(new ExecuteAck());
                        cores[1].SendMessage(new ResponseHwVersion(1, 2, 3));
                    }
                };
                var results = new BlockingCollection<object>();
                SessionController sc = new SessionController();
                sc.OnSessionResult += results.Add;
                // Errors go into the same queue as results, so Take returns whichever the
                // controller raises first.
                sc.OnSessionError += error => results.Add(error);
                Session session = sc.CreateSessionFromXml(
                    "<PELSARIO><session timeout='3000'><item direction='Sending' command='AskHwVersion'/><item direction='Receiving' command='ResponseHwVersion'/></session></PELSARIO>");

                Assert.True(sc.Execute(session));
                Assert.Same(session, Take(results));
                // The last queued item is the Receiving one, holding the received response; its
                // middle argument, 2, is the major version.
                Assert.Equal(2, ((ResponseHwVersion)session.CommandsQueue.Last().Message).FieldMajorVersionHW);

                // Nothing sends ResponseFwVersion, so after 500 ms the session must end with
                // SessionTimeout, even though Execute has already returned true.
                session = sc.CreateSessionFromXml(
                    "<PELSARIO><session timeout='500'><item direction='Receiving' command='ResponseFwVersion'/></session></PELSARIO>");
                Assert.True(sc.Execute(session));
                Assert.Equal(Core.Error.SessionTimeout, Take(results));
            }
            finally
            {
                cores[0].Close();
                cores[1].Close();
            }
        }
    }
}
