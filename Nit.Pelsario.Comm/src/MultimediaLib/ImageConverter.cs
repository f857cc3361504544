using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;

namespace Nit.Pelsario.MultimediaLib
{
    /// <summary>The pixels of an image in a device format.</summary>
    public class GraphicObject
    {
        public byte[] ByteArray { get; set; }
    }

    /// <summary>A glyph of a font: its bits, its image and its Unicode code (4 hex digits).</summary>
    public class GraphicFont : GraphicObject
    {
        public string UnicodeName { get; set; }

        public Image OriginalImage { get; set; }
    }

    /// <summary>
    /// Converts images to the device's pixel formats. Pixels go row by row, left to right:
    /// black and white 1 bit per pixel (1 = dark, the bits of all rows packed, first pixel in the
    /// high bit), grey 8 bits, RGB 24 bits (R, G, B), YCbCr 4:2:2 16 bits (Y0 Cb Y1 Cr for each
    /// pair of pixels, a last odd pixel paired with itself).
    /// </summary>
    public class ImageConverter
    {
        public GraphicObject ConvertBlackAndWhiteImageToByteArray(Bitmap image)
        {
            return new GraphicObject { ByteArray = Bits(image) };
        }

        public GraphicObject ConvertGrey256ImageToByteArray(Bitmap image)
        {
            return new GraphicObject { ByteArray = Pixels(image).Select(Luma).ToArray() };
        }

        public GraphicObject ConvertColorRGBImageToByteArray(Bitmap image)
        {
            return new GraphicObject { ByteArray = Pixels(image).SelectMany(c => new[] { c.R, c.G, c.B }).ToArray() };
        }

        public GraphicObject ConvertColorYCbCr422ImageToByteArray(Bitmap image)
        {
            List<byte> bytes = new List<byte>();
            for (int y = 0; y < image.Height; y++)
            {
                for (int x = 0; x < image.Width; x += 2)
                {
                    Color first = image.GetPixel(x, y);
                    Color second = image.GetPixel(Math.Min(x + 1, image.Width - 1), y);
                    bytes.AddRange(new[] { Luma(first), Chroma(first, second, 0.564), Luma(second), Chroma(first, second, 0.713) });
                }
            }
            return new GraphicObject { ByteArray = bytes.ToArray() };
        }

        /// <summary>A glyph drawn in black and white.</summary>
        public GraphicFont ConvertBlackAndWhiteFontToByteArray(Bitmap image)
        {
            return new GraphicFont { ByteArray = Bits(image), OriginalImage = image };
        }

        /// <summary>
        /// The glyphs of an NFZ font file: a zip archive of one image per glyph (BMP or PNG), each
        /// named after its Unicode code in 4 hex digits ("0041.bmp"), in the archive's order.
        /// </summary>
        public List<GraphicFont> GetGraphicObjectsFromNFZ(Stream nfz)
        {
            List<GraphicFont> glyphs = new List<GraphicFont>();
            using (ZipArchive archive = new ZipArchive(nfz, ZipArchiveMode.Read, true))
            {
                foreach (ZipArchiveEntry entry in archive.Entries.Where(e => e.Length > 0))
                {
                    MemoryStream data = new MemoryStream();
                    using (Stream glyph = entry.Open())
                        glyph.CopyTo(data);
                    GraphicFont font = ConvertBlackAndWhiteFontToByteArray(new Bitmap(data));
                    font.UnicodeName = Path.GetFileNameWithoutExtension(entry.Name);
                    glyphs.Add(font);
                }
            }
            return glyphs;
        }

        private static IEnumerable<Color> Pixels(Bitmap image)
        {
            for (int y = 0; y < image.Height; y++)
                for (int x = 0; x < image.Width; x++)
                    yield return image.GetPixel(x, y);
        }

        private static byte[] Bits(Bitmap image)
        {
            Color[] pixels = Pixels(image).ToArray();
            byte[] bits = new byte[(pixels.Length + 7) / 8];
            for (int i = 0; i < pixels.Length; i++)
            {
                if (Luma(pixels[i]) < 128)
                    bits[i / 8] |= (byte)(0x80 >> (i % 8));
            }
            return bits;
        }

        private static byte Luma(Color c)
        {
            return (byte)Math.Round(0.299 * c.R + 0.587 * c.G + 0.114 * c.B);
        }

        /// <summary>Cb (scale 0.564, from blue) or Cr (scale 0.713, from red) of two pixels, averaged.</summary>
        private static byte Chroma(Color a, Color b, double scale)
        {
            double value = 0;
            foreach (Color c in new[] { a, b })
                value += 128 + scale * ((scale < 0.6 ? c.B : c.R) - Luma(c));
            return (byte)Math.Max(0, Math.Min(255, Math.Round(value / 2)));
        }
    }

    /// <summary>
    /// Converts audio for the device: a RAW file is already samples in the device's format, so
    /// its bytes are taken as they are.
    /// </summary>
    public class AudioConverter
    {
        public byte[] ConvertAudioToByteArray(Stream audio)
        {
            MemoryStream bytes = new MemoryStream();
            audio.CopyTo(bytes);
            return bytes.ToArray();
        }
    }
}
