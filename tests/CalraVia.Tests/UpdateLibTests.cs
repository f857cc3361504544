/*
 * Drives the firmware updater and the device-information queries over the serial pair. The host
 * Core from CoreFactory sits on one end, and a second Core on the other end plays the device
 * through the answers Script installs. Each test instance opens both ends in its constructor and
 * closes them in Dispose. xUnit runs the tests of one collection one after another, so only one
 * test holds the ports at a time. Results come back through events, and the helpers wait for them
 * on blocking collections with a timeout.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.UpdateLib;
using Xunit;

namespace CalraVia.Tests
{
    using Core = Nit.Pelsario.Comm.Core.Core;

    /// <summary>
    /// Firmware update and device information against a scripted device on the serial pair.
    /// </summary>
    [Collection("Pelsario")]
    public class UpdateLibTests : IDisposable
    {
        /// <summary>
        /// Upgrade and Inform run against this end. The device Core below answers from the other
        /// port.
        /// </summary>
        private readonly Core _host = CoreFactory.GetCore();
        private readonly Core _device = new Core();
        /// <summary>
        /// Collects every message the device receives, in arrival order, so a test can inspect
        /// afterwards what the host sent.
        /// </summary>
        private readonly BlockingCollection<Message> _atDevice = new BlockingCollection<Message>();

        /// <summary>
        /// Both ends get the same communication settings before opening. A failed Open fails the
        /// test at once.
        /// </summary>
        public UpdateLibTests(SerialPairFixture pair)
        {
            foreach (Core core in new[] { _host, _device })
                core.SetupConfiguration("<PELSARIO><Communication><BaudRate>115200</BaudRate><AckTimeout>300</AckTimeout></Communication></PELSARIO>");
            Assert.True(_host.Open(pair.Port1, false));
            Assert.True(_device.Open(pair.Port2, false));
        }

        /// <summary>
        /// Closing both ends frees the ports for the next test in the collection.
        /// </summary>
        public void Dispose()
        {
            _host.Close();
            _device.Close();
        }

        /// <summary>The device answers each ask; it acknowledges firmware frames when told to.</summary>
        private void Script(bool ackFirmware, byte model = 17)
        {
            // Each ask gets a fixed answer. The asserts show the firmware answer reads back as
            // "3.4.54", while ResponseHwVersion(7, 1, 2) reads back as "1.2.7". The state answer's
            // second byte, 5, becomes DeviceState.
            _device.OnDataReceived += received =>
            {
                Message msg = (Message)received;
                _atDevice.Add(msg);
                Message answer =
                    msg is AskObjectModel ? (Message)new ResponseObjectModel(model, 0) :
                    msg is AskFwVersion ? (Message)new ResponseFwVersion(3, 4, 54) :
                    msg is AskHwVersion ? (Message)new ResponseHwVersion(7, 1, 2) :
                    msg is AskStateElement ? (Message)new ResponseStateElement { FieldINFO = new byte[] { 1, 5 } } :
                    msg is AskBuffer ? new ResponseBuffer(256) : (Message)null;
                // Messages with no answer above go unanswered. A firmware frame is acknowledged
                // only when ackFirmware is set, so with it off the host's packet waits go
                // unanswered.
                if (answer != null)
                    _device.SendMessage(answer);
                else if (ackFirmware && msg.ToString() == "ExecuteFirmwareUpgrade")
                    _device.SendMessage(new ExecuteAck());
            };
        }

        /// <summary>
        /// Writes the image to a temp file and runs one update against the host Core. It returns
        /// the error that OnBINUpgradeResult reports. Progress steps are added to the caller's
        /// collection.
        /// </summary>
        private Updater.UpdateError Upgrade(byte release, byte[] firmware, BlockingCollection<int> steps)
        {
            string bin = Path.GetTempFileName();
            File.WriteAllBytes(bin, firmware);
            var results = new BlockingCollection<Updater.UpdateError>();
            Updater updater = new Updater(1, bin, 3, 4, release, 64, false, 10, 0x2000);
            updater.OnBINUpgradeResult += (error, additional) => results.Add(error);
            // Packs both numbers into one int while keeping their order: step 2 of 3 becomes
            // 2*100+3 = 203.
            Core.OnProgressStepsSendingEventHandler progress = (step, total) => steps.Add(step * 100 + total);
            // Removed in finally because _host outlives one call. The second Upgrade in the same
            // test would otherwise also report to the first handler.
            _host.OnProgressStepsSending += progress;
            try
            {
                // A readonly field cannot be passed by ref outside the constructor, so a local
                // copy is passed.
                Core core = _host;
                updater.UpdateFirmwareModule(bin, 64, ref core);
                Updater.UpdateError result;
                // Waits up to 10 seconds for the result event. Failing to get one fails the
                // assert.
                Assert.True(results.TryTake(out result, 10000));
                return result;
            }
            finally
            {
                _host.OnProgressStepsSending -= progress;
            }
        }

        [Fact]
        public void Upgrade_SendsTheFileInAcknowledgedPackets()
        {
            Script(true);
            byte[] firmware = Enumerable.Range(0, 150).Select(i => (byte)i).ToArray();
            var steps = new BlockingCollection<int>();

            // Release 55 is newer than the device's 3.4.54, so the update goes ahead and succeeds.
            Assert.Equal(Updater.UpdateError.None, Upgrade(55, firmware, steps));

            Message[] packets = _atDevice.Where(m => m.ToString() == "ExecuteFirmwareUpgrade").ToArray();
            // The 8 header bytes plus the 150-byte file are sent as three packets, each reported
            // as step n of 3: 103, 203, 303.
            Assert.Equal(new[] { 103, 203, 303 }, steps);
            // The 64 passed to the updater limits each whole frame, not just its data.
            Assert.All(packets, p => Assert.True(p.ToByteArray().Length <= 64));
            // The data joined across packets begins with 1, then 0x2000 in four bytes with the
            // high byte first, then 3, 4 and the release. These match the constructor values, and
            // the file follows.
            Assert.Equal(new byte[] { 1, 0, 0, 0x20, 0, 3, 4, 55 }.Concat(firmware), packets.SelectMany(p => p.FieldINFO));
        }

        [Fact]
        public void Upgrade_RefusesTheSameVersionAndAnUnacknowledgedPacket()
        {
            Script(false);
            var steps = new BlockingCollection<int>();
            // Release 54 equals the device's build, so the update is aborted before any packet,
            // and no progress is reported.
            Assert.Equal(Updater.UpdateError.Aborted, Upgrade(54, new byte[10], steps));
            Assert.Empty(steps);

            // Release 60 passes the version check. Script(false) sends no acknowledgement, so
            // sending the packets fails.
            Assert.Equal(Updater.UpdateError.FailedPacketSending, Upgrade(60, new byte[10], steps));
        }

        /// <summary>
        /// Creates a DeviceInformation, starts the query chosen by the caller and waits for its
        /// single result event. It hands back both the data and the validation verdict.
        /// </summary>
        private DevInfoData Inform(Action<DeviceInformation> start, out ValidationResult result)
        {
            var results = new BlockingCollection<Tuple<DevInfoData, ValidationResult>>();
            DeviceInformation dev = new DeviceInformation { Timeout = 3000 };
            dev.OnDeviceInformationResult += (info, validation, additional) => results.Add(Tuple.Create(info, validation));
            start(dev);
            Tuple<DevInfoData, ValidationResult> answer;
            Assert.True(results.TryTake(out answer, 10000));
            result = answer.Item2;
            return answer.Item1;
        }

        [Fact]
        public void Identification_FillsEveryField()
        {
            Script(true);
            ValidationResult result;
            DevInfoData info = Inform(dev => dev.Identification(), out result);

            // Identification alone gives no verdict, so IsValid stays None.
            Assert.Equal(DeviceInformation.DeviceError.None, result.Error);
            Assert.Equal(ValidationResult.Validation.None, result.IsValid);
            Assert.Equal((byte)17, info.ModObj);
            Assert.Equal("3.4.54", info.FwVersion.ToString());
            Assert.Equal("1.2.7", info.HwVersion.ToString());
            // DeviceState is 5, the second byte of the scripted FieldINFO.
            Assert.Equal((byte)5, info.DeviceState);
            Assert.Equal((ushort)256, info.BufferSize);
        }

        [Fact]
        public void Validation_ComparesModelFirmwareAndState()
        {
            // Model 18 and state 5 match the device. The expected firmware 3.4.50 is older than
            // the device's 3.4.54, so the check succeeds and marks a downgrade.
            Script(true, 18);
            ValidationResult result;
            Inform(dev => dev.Validation(new ValidationInfo(18, new VVRRBB(3, 4, 50), 5, false)), out result);
            Assert.Equal(ValidationResult.Validation.Success, result.IsValid);
            Assert.True(result.IsDowngrade);

            // Model 17 differs from the device's 18. The model failure decides the result even
            // though the firmware version now matches.
            Inform(dev => dev.Validation(new ValidationInfo(17, new VVRRBB(3, 4, 54), 5, false)), out result);
            Assert.Equal(DeviceInformation.DeviceError.ModelValidationFailed, result.Error);
            Assert.Equal(ValidationResult.Validation.Failed, result.IsValid);
        }
    }
}
