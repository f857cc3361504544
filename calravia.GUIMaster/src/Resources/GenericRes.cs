/*
 * Draws the five status-bar icons once, when the class is first used, as 16×16 bitmaps each
 * holding one coloured dot; every field is a single shared image.
 */
using System.Drawing;

namespace calravia.GUIMaster.Resources
{
    /// <summary>
    /// The status bar's icons: plain placeholders, a coloured dot each.
    /// </summary>
    internal static class GenericRes
    {
        internal static readonly Image projectValid = Dot(Color.ForestGreen);
        internal static readonly Image projectNotValid = Dot(Color.Firebrick);
        internal static readonly Image notSaved = Dot(Color.Gray);
        internal static readonly Image savedModified = Dot(Color.Orange);
        internal static readonly Image saved = Dot(Color.SteelBlue);

        private static Image Dot(Color color)
        {
            Bitmap image = new Bitmap(16, 16);
            using (Graphics g = Graphics.FromImage(image))
            using (Brush brush = new SolidBrush(color))
            {
                // A 12-pixel circle set 2 pixels in leaves an even 2-pixel border in the 16-pixel
                // square.
                g.FillEllipse(brush, 2, 2, 12, 12);
            }

            return image;
        }
    }
}
