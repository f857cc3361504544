/*
 * Builds command messages through CommonForCommands from bitmaps, zipped glyph sets, raw audio and
 * text made on the spot. It checks the bytes placed in each message's INFO field and the length
 * written into PD. Each test takes a fresh clone of a registered command, fills it, then compares
 * the payload with values worked out from tiny images. For example, a 4 by 2 diagonal bitmap has
 * one black pixel per row.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.Harness;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// The harness's payload builders (CommonForCommands) over the library's converters, on files
    /// made here.
    /// </summary>
    public class HarnessPayloadTests
    {
        /// <summary>
        /// Clones the entry of CommandController.CommandsList, so the test fills its own message
        /// rather than the registered one.
        /// </summary>
        private static IMessage Command(string name)
        {
            return (IMessage)CommandController.CommandsList[name].Clone();
        }

        /// <summary>A W x H bitmap, black where x == y, white elsewhere.</summary>
        private static string Bitmap(int width, int height, string extension = ".bmp")
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);
            using (Bitmap image = new Bitmap(width, height))
            {
                for (int y = 0; y < height; y++)
                    for (int x = 0; x < width; x++)
                        image.SetPixel(x, y, x == y ? Color.Black : Color.White);
                // Always saved as BMP, whatever extension the name carries.
                image.Save(path, ImageFormat.Bmp);
            }
            return path;
        }

        private static int PdLength(IMessage message, int bytes)
        {
            byte[] pd = ((IParse)message).FieldPD;
            // Skips PD's first byte and reads the next bytes big-endian: PD {5, 0, 7} with bytes 2
            // gives 0 << 8 | 7 = 7.
            return (int)pd.Skip(1).Take(bytes).Aggregate(0u, (n, b) => n << 8 | b);
        }

        [Fact]
        public void Icons_CarryHeaderAndPixels()
        {
            string bmp = Bitmap(4, 2);
            IMessage bw = Command("ExecuteBWIcon");
            CommonForCommands.SetExecuteIconAudioCommand(bw, bmp);
            // 8 pixels at 1 bit: 1000 0100 (the diagonal)
            Assert.Equal(new byte[] { 0, 1, 4, 2, 0x84 }, bw.FieldINFO);
            // INFO has 5 bytes: four header bytes, of which 4 and 2 match width and height, plus
            // the one packed byte. PD carries that 5.
            Assert.Equal(5, PdLength(bw, 2));

            IMessage rgb = Command("ExecuteColorIconRGB");
            CommonForCommands.SetExecuteIconAudioCommand(rgb, bmp);
            // RGB takes three bytes per pixel after the 4-byte header: black 0,0,0 at (0,0), then
            // white.
            Assert.Equal(4 + 8 * 3, rgb.FieldINFO.Length);
            Assert.Equal(new byte[] { 0, 0, 0, 255, 255, 255 }, rgb.FieldINFO.Skip(4).Take(6));

            IMessage grey = Command("ExecuteGrayIcon");
            CommonForCommands.SetExecuteIconAudioCommand(grey, bmp);
            // Grey uses one byte per pixel, 0 for black and 255 for white, row after row, so the
            // diagonal puts 0 at positions 0 and 5.
            Assert.Equal(new byte[] { 0, 255, 255, 255, 255, 0, 255, 255 }, grey.FieldINFO.Skip(4));

            IMessage ycbcr = Command("ExecuteColorIconYCbCr422");
            CommonForCommands.SetExecuteIconAudioCommand(ycbcr, bmp);
            // In 4:2:2 two pixels share their chroma: black luma 0, Cb 128, white luma 255, Cr
            // 128. That makes 2 bytes per pixel.
            Assert.Equal(new byte[] { 0, 128, 255, 128 }, ycbcr.FieldINFO.Skip(4).Take(4));
            Assert.Equal(4 + 8 * 2, PdLength(ycbcr, 2));

            IMessage big = Command("ExecuteColorIconRGBBig");
            CommonForCommands.SetExecuteIconAudioCommand(big, bmp);
            // The Big variant writes width and height as two bytes each, for a 6-byte header.
            Assert.Equal(new byte[] { 0, 1, 0, 4, 0, 2 }, big.FieldINFO.Take(6));
            Assert.Equal(6 + 8 * 3, PdLength(big, 2));
        }

        [Fact]
        public void LargeIcon_LengthAbove32KFitsTheSixteenBits()
        {
            IMessage grey = Command("ExecuteGrayIcon");
            CommonForCommands.SetExecuteIconAudioCommand(grey, Bitmap(200, 200));
            // 200 × 200 grey bytes plus the 4-byte header make 40004. That is above 32767, so the
            // two length bytes 0x9C, 0x44 must be read unsigned.
            Assert.Equal(40004, grey.FieldINFO.Length);
            Assert.Equal(40004, PdLength(grey, 2));

            byte[] pd = new byte[3];
            Assert.Equal(40004, CommonForCommands.GetInfoGrayIconFromFile(Bitmap(200, 200), pd).Length);
            // GetInfoGrayIconFromFile fills the caller's 3-byte pd: a leading 0, then the length's
            // high and low byte.
            Assert.Equal(new byte[] { 0, 40004 >> 8, 40004 & 0xFF }, pd);
        }

        [Fact]
        public void FontChars_FromABitmapAndFromAnNfzFile()
        {
            IMessage glyph = Command("ExecuteFontChar");
            CommonForCommands.SetExecuteIconAudioCommand(glyph, Bitmap(4, 2));
            Assert.Equal(new byte[] { 0, 1, 2, 4, 2, 0x84 }, glyph.FieldINFO);
            Assert.Equal(6, PdLength(glyph, 2));

            string nfz = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".nfz");
            using (ZipArchive zip = ZipFile.Open(nfz, ZipArchiveMode.Create))
            {
                // The entry name read as hex gives the first two INFO bytes, so 0041 becomes 0x00,
                // 0x41.
                zip.CreateEntryFromFile(Bitmap(4, 2), "0041.bmp");
                zip.CreateEntryFromFile(Bitmap(3, 3), "00E9.bmp");
            }
            List<IMessage> chars = CommonForCommands.GetMessagesNFZ(Command("ExecuteFontChar"), nfz);

            Assert.Equal(2, chars.Count);
            Assert.Equal(new byte[] { 0x00, 0x41, 2, 4, 2, 0x84 }, chars[0].FieldINFO);
            // 9 pixels at 1 bit: 1000 1000 1(000 0000)
            Assert.Equal(new byte[] { 0x00, 0xE9, 3, 3, 3, 0x88, 0x80 }, chars[1].FieldINFO);
            // PD holds the INFO length 7 after its first byte.
            Assert.Equal(new byte[] { 5, 0, 7 }, ((IParse)chars[1]).FieldPD);
            Assert.Equal(new byte[] { 0x69 }, ((IParse)chars[1]).FieldFC);
        }

        [Fact]
        public void Audio_CarriesItsHeaderAndLength()
        {
            string raw = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".raw");
            File.WriteAllBytes(raw, new byte[] { 10, 20, 30 });

            IMessage track = Command("ExecuteAudioTrack");
            CommonForCommands.SetExecuteIconAudioCommand(track, raw);
            // The 3 raw bytes follow a 4-byte header, giving 7, the length in PD.
            Assert.Equal(new byte[] { 0, 1, 0, 0, 10, 20, 30 }, track.FieldINFO);
            Assert.Equal(7, PdLength(track, 2));

            IMessage ex = Command("ExecuteAudioTrackEx");
            CommonForCommands.SetExecuteIconAudioCommand(ex, raw);
            // The Ex variant writes the same length 7 in four PD bytes.
            Assert.Equal(7, PdLength(ex, 4));

            IMessage lang = Command("ExecuteLangAudioTrack");
            CommonForCommands.SetExecuteIconAudioCommand(lang, raw);
            // The language track's header is one byte longer, 5 bytes before the audio.
            Assert.Equal(new byte[] { 0, 1, 0, 0, 0, 10, 20, 30 }, lang.FieldINFO);
        }

        [Fact]
        public void TextualMessage_IsUtf16BigEndianAfterItsHeader()
        {
            IMessage text = Command("ExecuteTextualMessage");
            CommonForCommands.SetExecuteTextualMessage(text, "Hé");
            // "Hé" takes 4 bytes in UTF-16 big-endian, so INFO is 8 bytes with the header, and PD
            // says 8.
            Assert.Equal(new byte[] { 0, 1, 0, 2 }.Concat(Encoding.BigEndianUnicode.GetBytes("Hé")), text.FieldINFO);
            Assert.Equal(8, PdLength(text, 2));
        }
    }
}
