/*
 * Tests the Pelsario harness away from its screen: the command lists from CommonForCommands, the
 * split of a message into counted blocks, the upgrade and validation XML files, and the form's
 * block transfer, retry, port opening, font, firmware result and session paths. The form tests run
 * through OnFormThread on an STA thread with a 30-second limit. They reach the form's private
 * methods and fields by reflection. They talk over the serial pair from SerialPairFixture: Port1
 * is held by the core or the form, and Port2 by a plain SerialPort or a second Core acting as the
 * device. Tests in the Pelsario collection run one after another, which the core from CoreFactory
 * and the single port pair need.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Harness;
using Nit.Pelsario.UpdateLib;
using Xunit;

namespace CalraVia.Tests
{
    using Core = Nit.Pelsario.Comm.Core.Core;
    using Message = Nit.Pelsario.Comm.Command.Message;

    /// <summary>
    /// The harness's own code where it is not bound to the screen: its command lists, the block
    /// split, its configuration files, and the block transfer of the form.
    /// </summary>
    [Collection("Pelsario")]
    public class HarnessTests
    {
        /// <summary>
        /// Names of a connected serial pair: Port1 is always the harness side and Port2 the device
        /// side.
        /// </summary>
        private readonly SerialPairFixture _pair;

        /// <summary>
        /// xUnit passes in the fixture shared by the Pelsario collection.
        /// </summary>
        public HarnessTests(SerialPairFixture pair)
        {
            _pair = pair;
        }

        [Fact]
        public void CommandLists_SplitHarnessAndSimulatorCommands()
        {
            Dictionary<string, IMessage> harness, icons, audio, fonts, texts, simulator;
            // Ask commands such as AskFwVersion land in the harness list, and responses stay out
            // of it; icons, audio, fonts and texts come back in their own dictionaries, with
            // exactly 8 icon commands expected.
            List<string> harnessNames = CommonForCommands.GetListHarnessCommands(out harness, out icons, out audio, out fonts, out texts);
            Assert.Contains("AskFwVersion", harnessNames);
            Assert.Contains("ExecuteFontChar", fonts.Keys);
            Assert.Equal(8, icons.Count);
            Assert.DoesNotContain("ResponseFwVersion", harnessNames);

            // with no soft commands loaded the simulator list still fills
            CoreFactory.GetCore().SetupConfiguration("<PELSARIO/>");
            // The simulator list is the mirror image: it holds the responses and ExecuteAck but
            // not the asks.
            List<string> simulatorNames = CommonForCommands.GetListSimulatorCommands(out simulator, true, true);
            Assert.Contains("ResponseFwVersion", simulatorNames);
            Assert.Contains("ExecuteAck", simulatorNames);
            Assert.DoesNotContain("AskFwVersion", simulatorNames);

            // A command defined only in the configuration; its info attribute '0102' must come out
            // as FieldINFO bytes 1, 2.
            CoreFactory.GetCore().SetupConfiguration("<PELSARIO><command name='ResponseSerial' ft='7F' fc='60' pd='' info='0102'/></PELSARIO>");
            try
            {
                Assert.Contains("ResponseSerial", CommonForCommands.GetListSimulatorCommands(out simulator, true, true));
                Assert.Equal(new byte[] { 1, 2 }, simulator["ResponseSerial"].FieldINFO);
            }
            finally
            {
                // Puts the empty configuration back so ResponseSerial does not leak into later
                // tests that use the same core.
                CoreFactory.GetCore().SetupConfiguration("<PELSARIO/>");
            }
        }

        [Fact]
        public void BlockSplit_CountsDownAndCarriesEachSlice()
        {
            // Cloned so that setting FieldINFO leaves the shared entry in CommandsList untouched.
            IMessage icon = (IMessage)CommandController.CommandsList["ExecuteBWIcon"].Clone();
            // Bytes 0 to 24, so the rejoined slices can be checked for order as well as length.
            icon.FieldINFO = Enumerable.Range(0, 25).Select(i => (byte)i).ToArray();

            // 20 bytes less FT, FC, a 5-byte PD and the FCS leave 11 bytes a block
            IMessage[] blocks = CommonForCommands.getBlockMessages(icon, 20);
            // 25 bytes at 11 a block: 11 + 11 + 3.
            Assert.Equal(new[] { 11, 11, 3 }, blocks.Select(b => b.FieldINFO.Length));
            // In each block's PD, byte 2 counts the blocks left including this one (3 on the
            // first, 1 on the last), and the last two bytes hold 0 and the slice length (11 here,
            // 3 on the last).
            Assert.Equal(new byte[] { 0x10, 0, 3, 0, 11 }, ((IParse)blocks[0]).FieldPD);
            Assert.Equal(new byte[] { 0x10, 0, 1, 0, 3 }, ((IParse)blocks[2]).FieldPD);
            Assert.Equal(icon.FieldINFO, blocks.SelectMany(b => b.FieldINFO));
            // Every framed block, overhead included, must stay within the 20-byte limit.
            Assert.All(blocks, b => Assert.True(b.ToByteArray().Length <= 20));

            // A message that already fits is not split: the same instance comes back alone.
            Assert.Same(icon, CommonForCommands.getBlockMessages(icon, 100).Single());
            // The overhead is 9 bytes (20 − 11), so a 9-byte limit leaves no room for INFO and the
            // split throws.
            Assert.Throws<Exception>(() => CommonForCommands.getBlockMessages(icon, 9));
        }

        [Fact]
        public void ConfigurationFiles_ForUpgradeAndValidation()
        {
            string upgrade = Path.GetTempFileName();
            File.WriteAllText(upgrade, "<pelsario><device><moduleid>2</moduleid><buffdim>128</buffdim><baseAddr>4096</baseAddr></device>" +
                "<firmware><pathname>fw.bin</pathname><fileversion>3</fileversion><filerelease>4</filerelease><filebuild>55</filebuild></firmware>" +
                "<upgrade><nocheck>true</nocheck><progresssteps>10</progresssteps></upgrade></pelsario>");
            // Each nested element fills the matching member of the pelsario object.
            pelsario config = Common.parseXML(upgrade);
            Assert.Equal(128, config.device.buffdim);
            Assert.Equal(55, config.firmware.filebuild);
            Assert.True(config.upgrade.nocheck);
            Assert.Equal(10, config.upgrade.progresssteps);

            string validation = Path.GetTempFileName();
            File.WriteAllText(validation, "<FWValidation><firmware><objModel>17</objModel><FWversion>3</FWversion><FWrelease>4</FWrelease>" +
                "<FWbuild>54</FWbuild><state>5</state></firmware><validation><nocheck>false</nocheck></validation></FWValidation>");
            FWValidation expected = Common.parseXMLValidation(validation);
            Assert.Equal(17, expected.firmware.objModel);
            Assert.Equal(5, expected.firmware.state);
            Assert.False(expected.validation.nocheck);
        }

        [Fact]
        public void ConfigurationFiles_CanBeRewrittenAfterReading()
        {
            // If reading kept the file open, the second WriteAllText below would throw instead of
            // replacing the contents.
            string upgrade = Path.GetTempFileName();
            File.WriteAllText(upgrade, "<pelsario><device><buffdim>64</buffdim></device></pelsario>");
            Assert.Equal(64, Common.parseXML(upgrade).device.buffdim);
            File.WriteAllText(upgrade, "<pelsario><device><buffdim>128</buffdim></device></pelsario>");
            Assert.Equal(128, Common.parseXML(upgrade).device.buffdim);

            // a file with a format error can be mended and read again
            string validation = Path.GetTempFileName();
            File.WriteAllText(validation, "<FWValidation><firmware><state>five</state></firmware></FWValidation>");
            // "five" is not a number, so reading must fail with InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => Common.parseXMLValidation(validation));
            // This write succeeds only if the failed read released the file.
            File.WriteAllText(validation, "<FWValidation><firmware><state>5</state></firmware></FWValidation>");
            Assert.Equal(5, Common.parseXMLValidation(validation).firmware.state);
        }

        /// <summary>Runs on a thread of its own, so a message box left open fails the test instead of hanging it.</summary>
        internal static void OnFormThread(Action body)
        {
            // An exception on the form thread would not reach xUnit, so it is kept here and thrown
            // again after the join.
            Exception failure = null;
            // A background thread does not keep the test process alive if it never ends.
            Thread thread = new Thread(() =>
            {
                try { body(); }
                catch (Exception ex) { failure = ex; }
            }) { IsBackground = true };
            // WinForms controls and message boxes need a single-threaded apartment.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            // After 30 s the thread is left running and the test fails with this message.
            Assert.True(thread.Join(30000), "the form is waiting on a dialog");
            if (failure != null)
                throw new Exception("form thread", failure);
        }

        /// <summary>Calls a private method of the form, chosen by the types of the arguments.</summary>
        private static object Call(HarnessForm form, string name, params object[] args)
        {
            // The runtime type of each argument selects the overload, so no argument may be null;
            // a missing method makes Invoke fail on null.
            return typeof(HarnessForm).GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic, null, args.Select(a => a.GetType()).ToArray(), null).Invoke(form, args);
        }

        /// <summary>A form with its window, loaded as at the program's start.</summary>
        private static HarnessForm LoadedForm()
        {
            HarnessForm form = new HarnessForm();
            // Reading Handle creates the window, which the form needs before Load and for
            // InvokeRequired to tell threads apart.
            Assert.NotEqual(IntPtr.Zero, form.Handle);
            // The form is never shown, so its Load handler is called directly.
            Call(form, "HarnessForm_Load", form, EventArgs.Empty);
            return form;
        }

        /// <summary>Runs the thread's messages until done is true, for at most 10 seconds.</summary>
        private static void PumpUntil(Func<bool> done)
        {
            // The loop ends quietly on timeout; callers check afterwards whether done was reached.
            DateTime end = DateTime.Now.AddSeconds(10);
            while (DateTime.Now < end && !done())
            {
                // DoEvents runs the calls the form has invoked onto this thread, plus the timer
                // ticks of AnswerMessageBoxes.
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        private static FieldInfo Field(string name)
        {
            // Returns null when the field does not exist, which then shows up as a
            // NullReferenceException at the caller.
            return typeof(HarnessForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic);
        }

        /// <summary>
        /// Answers each message box with OK, as a user would, and keeps its text, marked when the box
        /// is not on the thread of the timer.
        /// </summary>
        private static List<string> AnswerMessageBoxes()
        {
            // Filled on timer ticks and returned live, so callers read it after pumping messages.
            List<string> shown = new List<string>();
            // A Windows Forms timer ticks on the thread that started it, and a modal message box's
            // own message loop keeps those ticks coming while the box is open.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };
            timer.Tick += (sender, e) =>
            {
                // ToList takes a snapshot first, because closing a box changes
                // Application.OpenForms during the loop.
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.Modal && f.GetType().Name == "MessageBoxForm").ToList())
                {
                    // InvokeRequired is true when the box belongs to another thread, which the
                    // prefix marks so tests can reject it; the text comes from the box's private
                    // msgbox_text field.
                    shown.Add((box.InvokeRequired ? "off the form's thread: " : "") + (string)box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(box));
                    box.Close();
                }
            };
            timer.Start();
            return shown;
        }

        [Fact]
        public void BlockTransfer_SendsOneNewBlockForEachAck()
        {
            OnFormThread(() =>
            {
                // Built without reading Handle, unlike LoadedForm.
                HarnessForm form = new HarnessForm();
                Func<string, object[], object> call = (name, args) => Call(form, name, args);
                Action<string, object> set = (name, value) => Field(name).SetValue(form, value);
                call("HarnessForm_Load", new object[] { form, EventArgs.Empty });

                Core core = CoreFactory.GetCore();
                // The baud rate has to match the device-side SerialPort below.
                core.SetupConfiguration("<PELSARIO><Communication><BaudRate>115200</BaudRate></Communication></PELSARIO>");
                using (SerialPort device = new SerialPort(_pair.Port2, 115200) { ReadTimeout = 2000 })
                {
                    device.Open();
                    Assert.True(core.Open(_pair.Port1, false));
                    try
                    {
                        // Split at 20 bytes, these 25 INFO bytes make three blocks, matching the
                        // three counters checked at the end.
                        Message message = new Message { FieldFT = 125, FieldFC = new byte[] { 0x70 }, FieldPD = new byte[] { 0 }, FieldINFO = new byte[25] };
                        IMessage[] blocks = CommonForCommands.getBlockMessages(message, 20);
                        set("coreObj", core);
                        set("blockedMessage", blocks);
                        set("ackNackBlockedFrames", blocks.Length);

                        // Byte 2 of each received block's PD, in arrival order.
                        List<byte> counters = new List<byte>();
                        // The first block goes out here; each later one is sent only after a
                        // simulated ACK.
                        call("sendBlockedFrames", new object[0]);
                        for (int ack = 0; ack < 3; ack++)
                        {
                            // the block's frame, between STX and ETX
                            List<byte> body = new List<byte>();
                            int b;
                            // Skips STX, the frame's first byte.
                            device.ReadByte();
                            while ((b = device.ReadByte()) != Core.ETX)
                                body.Add(b == Core.DLE ? (byte)(device.ReadByte() ^ 0x20) : (byte)b);
                            // Unframe parses the unescaped bytes back into a message, whose PD
                            // carries the countdown.
                            counters.Add(((IParse)Core.Unframe(body.ToArray())).FieldPD[2]);
                            // After a pause, the line must be empty: one send call puts exactly
                            // one block out, and the next waits for an ACK.
                            Thread.Sleep(200);
                            Assert.Equal(0, device.BytesToRead);

                            // what the form does on an ACK during a transfer
                            call("EnableSendMessage", new object[] { true });
                            call("decrementackNackBlockedFrames", new object[0]);
                            call("sendBlockedFrames", new object[0]);
                        }
                        // Blocks left counted down 3, 2, 1: each block was sent once, in order.
                        Assert.Equal(new byte[] { 3, 2, 1 }, counters);
                    }
                    finally
                    {
                        core.Close();
                    }
                }
            });
        }

        [Fact]
        public void UncheckedRetry_SendsOnce()
        {
            OnFormThread(() =>
            {
                HarnessForm form = new HarnessForm();
                Call(form, "HarnessForm_Load", form, EventArgs.Empty);
                CheckBox retry = (CheckBox)Field("chkRetryCmdHC").GetValue(form);
                TextBox retries = (TextBox)Field("txtRetryHC").GetValue(form);

                Core core = CoreFactory.GetCore();
                // The ACK timeout is set to 100. With retries still active, a retry count of 2
                // would put three frames on the line within the 600 ms wait below.
                core.SetupConfiguration("<PELSARIO><Communication><BaudRate>115200</BaudRate><AckTimeout>100</AckTimeout></Communication></PELSARIO>");
                using (SerialPort device = new SerialPort(_pair.Port2, 115200))
                {
                    device.Open();
                    Assert.True(core.Open(_pair.Port1, false));
                    try
                    {
                        Field("coreObj").SetValue(form, core);
                        // Retry 2 reaches the core; then Retry is unchecked and the box shows 0
                        retry.Checked = true;
                        retries.Text = "2";
                        // Copies the checkbox and the count from the text box into the core while
                        // Retry is still checked.
                        Call(form, "setRetrySendMessage");
                        retry.Checked = false;

                        Call(form, "createSendMessage", (object)new AskFwVersion());
                        Thread.Sleep(600);
                        // Unchecking Retry must leave the box at 0.
                        Assert.Equal("0", retries.Text);
                        int framesOnTheLine = 0;
                        // Each frame ends with one unescaped ETX, so counting ETX bytes counts
                        // frames.
                        while (device.BytesToRead > 0)
                            framesOnTheLine += device.ReadByte() == Core.ETX ? 1 : 0;
                        Assert.Equal(1, framesOnTheLine);
                    }
                    finally
                    {
                        core.Close();
                    }
                }
            });
        }

        [Fact]
        public void OpenCommunication_AfterAFaultyConfigurationOpens()
        {
            OnFormThread(() =>
            {
                HarnessForm form = LoadedForm();
                // Answers the error box the failed open shows, which would otherwise block the
                // thread.
                List<string> shown = AnswerMessageBoxes();
                ((ComboBox)Field("cmbPortHC").GetValue(form)).DataSource = new List<string> { _pair.Port1 };
                try
                {
                    // a script whose baud rate is not a number fails the open
                    Field("xmlScript").SetValue(form, "<PELSARIO><Communication><BaudRate>fast</BaudRate></Communication></PELSARIO>");
                    // "fast" is not a baud rate, so this open fails.
                    Call(form, "btnOpenCommHC_Click", form, EventArgs.Empty);

                    // the mended script opens the port
                    Field("xmlScript").SetValue(form, "<PELSARIO><Communication><BaudRate>115200</BaudRate></Communication></PELSARIO>");
                    Call(form, "btnOpenCommHC_Click", form, EventArgs.Empty);
                    // This message would mean the failed attempt left the form believing the port
                    // was open.
                    Assert.DoesNotContain("Communication has already open.", shown);
                    Assert.True(CoreFactory.GetCore().IsConnected);
                }
                finally
                {
                    // Closes Port1 whatever the outcome, so later tests can open it.
                    Call(form, "closeSerial");
                }
            });
        }

        [Fact]
        public void NfzFontChars_SendEachCharInBlocks()
        {
            // an NFZ font: one image a glyph, named after its Unicode code
            string nfz = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".NFZ");
            // Entries are named by code in four hex digits: glyphs 0x41 to 0x43 become 0041.bmp,
            // 0042.bmp and 0043.bmp.
            using (ZipArchive archive = new ZipArchive(File.Create(nfz), ZipArchiveMode.Create))
            {
                for (int glyph = 0; glyph < 3; glyph++)
                {
                    using (Bitmap image = new Bitmap(16, 16))
                    using (Graphics g = Graphics.FromImage(image))
                    using (MemoryStream bmp = new MemoryStream())
                    using (Stream entry = archive.CreateEntry(string.Format("{0:X4}.bmp", 0x41 + glyph)).Open())
                    {
                        g.Clear(Color.White);
                        // The bar widths 4, 8 and 12 make each glyph's bits different, so a
                        // mixed-up char would fail the comparison.
                        g.FillRectangle(Brushes.Black, 2, 2, 4 + 4 * glyph, 12);
                        image.Save(bmp, ImageFormat.Bmp);
                        bmp.WriteTo(entry);
                    }
                }
            }
            OnFormThread(() =>
            {
                HarnessForm form = LoadedForm();
                // A second Core on Port2 plays the device.
                Core device = new Core();
                device.SetupConfiguration("<PELSARIO><Communication><BaudRate>115200</BaudRate></Communication></PELSARIO>");
                // the device keeps each frame and acknowledges it
                List<IParse> frames = new List<IParse>();
                device.OnDataReceived += msg =>
                {
                    // Acknowledgements are skipped so the device never acknowledges an ACK.
                    if (Core.IsAcknowledgement((Message)msg))
                        return;
                    // The list is read under the same lock after pumping.
                    lock (frames)
                        frames.Add((IParse)msg);
                    device.SendMessage(new ExecuteAck());
                };
                Assert.True(device.Open(_pair.Port2, false));
                ComboBox port = new ComboBox();
                port.Items.Add(_pair.Port1);
                port.SelectedIndex = 0;
                try
                {
                    // Opens Port1 through the form's own path, with the script and the selected
                    // port.
                    Assert.True((bool)Call(form, "openSerial", "<PELSARIO><Communication><BaudRate>115200</BaudRate></Communication></PELSARIO>", port));
                    ((ListBox)Field("lstboxCommandsHC").GetValue(form)).SelectedItem = "ExecuteFontChar";
                    ((TextBox)Field("txtBrowseHC").GetValue(form)).Text = nfz;
                    // Reads the NFZ file and builds one message per glyph into msgNFZ.
                    Call(form, "completeIconAudioFontMessage");
                    List<IMessage> chars = (List<IMessage>)Field("msgNFZ").GetValue(form);
                    Assert.Equal(3, chars.Count);

                    // 37 bytes a char (code, sizes, 32 of bits) in frames of 20 bytes: 4 blocks a char
                    ((TextBox)Field("txtSendMaxByteHC").GetValue(form)).Text = "20";
                    // Each 37-byte char takes 4 blocks of at most 11 bytes (11 + 11 + 11 + 4), so
                    // 3 chars make 12 frames.
                    Call(form, "btnSendMessage_Click", Field("btnSendMessageHC").GetValue(form), EventArgs.Empty);
                    // Pumping lets the form handle each ACK on this thread and send the next
                    // block.
                    PumpUntil(() => frames.Count >= 12);
                    // The extra wait and pump let any frame beyond the twelfth arrive, so the
                    // count below is exact.
                    Thread.Sleep(300);
                    Application.DoEvents();

                    // the blocks of each char, counting down, carry that char
                    lock (frames)
                    {
                        Assert.Equal(12, frames.Count);
                        for (int c = 0; c < 3; c++)
                        {
                            // Chars are sent one after another, 4 consecutive frames each.
                            IEnumerable<IParse> blocks = frames.Skip(4 * c).Take(4);
                            Assert.Equal(new byte[] { 4, 3, 2, 1 }, blocks.Select(b => b.FieldPD[2]));
                            Assert.Equal(chars[c].FieldINFO, blocks.SelectMany(b => ((IMessage)b).FieldINFO));
                        }
                    }
                }
                finally
                {
                    Call(form, "closeSerial");
                    device.Close();
                }
            });
        }

        [Fact]
        public void FirmwareUpgrade_ADowngradeThenItsResult()
        {
            OnFormThread(() =>
            {
                HarnessForm form = LoadedForm();
                List<string> shown = AnswerMessageBoxes();
                Field("coreObj").SetValue(form, CoreFactory.GetCore());
                // Gives the result handler an updater to drop.
                Field("upd").SetValue(form, new Updater(2, "fw.bin", 1, 0, 0, 64, false, 10, 4096));

                TextBox file = (TextBox)Field("txtBrowseFW").GetValue(form);
                // The file box must be cleared by the successful result.
                file.Text = "upgrade.xml";

                // the updater warns of the downgrade, goes on, and then gives its result, from its own thread
                Thread updater = new Thread(() =>
                {
                    Call(form, "upd_OnBINUpgradeResult", Updater.UpdateError.Downgrade, "1.0.0");
                    Call(form, "upd_OnBINUpgradeResult", Updater.UpdateError.None, string.Empty);
                }) { IsBackground = true };
                updater.Start();
                // Pumping runs the calls the handler invokes onto the form thread.
                PumpUntil(() => !updater.IsAlive);
                // Exactly two boxes, in this order, neither of them opened off the form's thread.
                Assert.Equal(new[] { "Warning: downgrade.", "Updating successful." }, shown);
                Assert.Null(Field("upd").GetValue(form));
                Assert.Equal(string.Empty, file.Text);
            });
        }

        [Fact]
        public void Session_LogsItsSentFramesAndItsQueue()
        {
            // Two Sending items, AskFwVersion then AskHwVersion, with a timeout of 3000.
            string script = Path.GetTempFileName();
            File.WriteAllText(script, "<PELSARIO><session timeout='3000'><item direction='Sending' command='AskFwVersion'/>" +
                "<item direction='Sending' command='AskHwVersion'/></session></PELSARIO>");
            OnFormThread(() =>
            {
                HarnessForm form = LoadedForm();
                Core device = new Core();
                device.SetupConfiguration("<PELSARIO><Communication><BaudRate>115200</BaudRate></Communication></PELSARIO>");
                // the device acknowledges each frame that is not an acknowledgement
                device.OnDataReceived += msg =>
                {
                    if (!Core.IsAcknowledgement((Message)msg))
                        device.SendMessage(new ExecuteAck());
                };
                Assert.True(device.Open(_pair.Port2, false));
                ComboBox port = new ComboBox();
                port.Items.Add(_pair.Port1);
                port.SelectedIndex = 0;
                try
                {
                    Assert.True((bool)Call(form, "openSerial", "<PELSARIO><Communication><BaudRate>115200</BaudRate></Communication></PELSARIO>", port));
                    Field("fileScriptPath").SetValue(form, script);
                    // Starts the session over the open port; the device acknowledges each command.
                    Call(form, "btnStartSessionHC_Click", form, EventArgs.Empty);

                    ListView log = (ListView)Field("listViewComunicationFlow").GetValue(form);
                    // Counts the log rows whose first column reads the given command name.
                    Func<string, int> rows = text => log.Items.Cast<ListViewItem>().Count(r => r.Text == text);
                    // The second AskHwVersion row appears last, when the queue is logged at the
                    // end of the session.
                    PumpUntil(() => rows("AskHwVersion") >= 2);
                    // each frame when it went out, then the session's queue when it completed
                    Assert.Equal(2, rows("AskFwVersion"));
                    Assert.Equal(2, rows("AskHwVersion"));
                    // Exactly two rows whose second column reads StartSection.
                    Assert.Equal(2, log.Items.Cast<ListViewItem>().Count(r => r.SubItems[1].Text == "StartSection"));
                    Assert.Equal("Session actual command: 2/2", ((Label)Field("SessionCmdNumLbl").GetValue(form)).Text);
                }
                finally
                {
                    Call(form, "closeSerial");
                    device.Close();
                }
            });
        }
    }
}
