using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace BTTree.Images
{
  /// <summary>
  /// The tree's own images, for nodes whose image file is absent: made on first use and shared by
  /// every tree until ReleaseAllResources disposes them.
  /// </summary>
  internal static class ResourceManager
  {
    private const string IMAGE_BULLET_BALL_GLASS_BLUE = "Image.bullet_ball_glass_blue";
    private const int IMAGE_SIZE = 16;

    private static readonly Dictionary<string, Image> _images = new Dictionary<string, Image>();

    /// <summary>
    /// The image of that name, or null when the tree has none of that name.
    /// </summary>
    internal static Image GetImage(string name)
    {
      lock (_images)
      {
        Image image;
        if (!_images.TryGetValue(name, out image) && name == IMAGE_BULLET_BALL_GLASS_BLUE)
        {
          image = DrawBall(Color.LightSkyBlue, Color.RoyalBlue);
          _images.Add(name, image);
        }
        return image;
      }
    }

    internal static void ReleaseAllResources()
    {
      lock (_images)
      {
        foreach (Image image in _images.Values)
        {
          image.Dispose();
        }
        _images.Clear();
      }
    }

    private static Image DrawBall(Color light, Color dark)
    {
      var bitmap = new Bitmap(IMAGE_SIZE, IMAGE_SIZE);
      using (Graphics g = Graphics.FromImage(bitmap))
      using (var brush = new LinearGradientBrush(new Rectangle(0, 0, IMAGE_SIZE, IMAGE_SIZE), light, dark, 45f))
      {
        g.SmoothingMode = SmoothingMode.AntiAlias;
        g.FillEllipse(brush, 2, 2, IMAGE_SIZE - 4, IMAGE_SIZE - 4);
        g.FillEllipse(Brushes.White, 5, 4, 4, 3);
      }
      return bitmap;
    }
  }
}
