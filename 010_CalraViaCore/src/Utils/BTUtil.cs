using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using CalraVia.Core.Resources;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Helpers shared by the product's modules.
    /// </summary>
    public static class BTUtil
    {
        /// <summary>
        /// What ClearFolder removes.
        /// </summary>
        [Flags]
        public enum DeleteOptions
        {
            /// <summary>Every file and subfolder of the folder; the folder itself stays.</summary>
            All = 1
        }

        /// <summary>
        /// The text of the key from the module's table, else from the master's table, else the key
        /// itself. Either table may be null.
        /// </summary>
        public static string GetStringFromMultipleDictionary(string key, TxtResourceManager master, TxtResourceManager module)
        {
            string text = module != null ? module.GetString(key) : null;
            if (text == null && master != null)
                text = master.GetString(key);

            return text ?? key;
        }

        #region Images

        private static readonly Dictionary<string, List<Image>> _images = new Dictionary<string, List<Image>>();

        /// <summary>
        /// Loads an image file, keeping it under the caller's id until SafeDisposeImages releases it;
        /// null when the file is missing or is not an image.
        /// </summary>
        public static Image SafeLoadImage(string callerId, string path)
        {
            Image image;
            try
            {
                // read from a copy in memory, so the file is not locked while the image lives
                image = Image.FromStream(new MemoryStream(File.ReadAllBytes(path)));
            }
            catch (Exception)
            {
                return null;
            }

            lock (_images)
            {
                if (!_images.ContainsKey(callerId))
                    _images.Add(callerId, new List<Image>());
                _images[callerId].Add(image);
            }

            return image;
        }

        /// <summary>
        /// Disposes the images loaded under the caller's id.
        /// </summary>
        public static void SafeDisposeImages(string callerId)
        {
            List<Image> images;
            lock (_images)
            {
                if (!_images.TryGetValue(callerId, out images))
                    return;
                _images.Remove(callerId);
            }

            images.ForEach(image => image.Dispose());
        }

        #endregion

        #region Folders

        /// <summary>
        /// Empties a folder as the options say; a missing folder is left missing.
        /// </summary>
        public static void ClearFolder(string path, DeleteOptions options)
        {
            if (!Directory.Exists(path))
                return;

            if ((options & DeleteOptions.All) == DeleteOptions.All)
            {
                foreach (string file in Directory.GetFiles(path))
                    File.Delete(file);
                foreach (string folder in Directory.GetDirectories(path))
                    Directory.Delete(folder, true);
            }
        }

        /// <summary>
        /// Creates a folder and the folders above it that are missing.
        /// </summary>
        public static void CreateFolder(string path)
        {
            Directory.CreateDirectory(path);
        }

        /// <summary>
        /// Copies the content of a folder, subfolders included, into another, overwriting files.
        /// </summary>
        public static void CopyFolder(string sourcePath, string destPath)
        {
            Directory.CreateDirectory(destPath);
            foreach (string file in Directory.GetFiles(sourcePath))
                File.Copy(file, Path.Combine(destPath, Path.GetFileName(file)), true);
            foreach (string folder in Directory.GetDirectories(sourcePath))
                CopyFolder(folder, Path.Combine(destPath, Path.GetFileName(folder)));
        }

        #endregion
    }
}
