using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using CalraVia.Core.Utils;

namespace CalraVia.GalviVex.Utility
{
    /// <summary>
    /// The images of the parameters file by id, loaded from files under the base path and kept
    /// under the caller's id until Dispose.
    /// </summary>
    internal class PGImagesContainer : IDisposable
    {
        private readonly string _callerId;
        private readonly string _basePath;
        private readonly Dictionary<string, Image> _images = new Dictionary<string, Image>();

        internal PGImagesContainer(string callerId, string basePath)
        {
            _callerId = callerId;
            _basePath = basePath;
        }

        /// <summary>
        /// Loads &lt;basePath&gt;/&lt;path&gt;/&lt;name&gt;; a file that is missing or not an image is left out.
        /// </summary>
        internal void AddImage(string id, string path, string name)
        {
            Image image = BTUtil.SafeLoadImage(_callerId, Path.Combine(_basePath, path, name));
            if (image != null)
                _images[id] = image;
        }

        /// <summary>
        /// Null for an unknown id.
        /// </summary>
        internal Image GetImage(string id)
        {
            Image image;
            return id != null && _images.TryGetValue(id, out image) ? image : null;
        }

        public void Dispose()
        {
            _images.Clear();
            BTUtil.SafeDisposeImages(_callerId);
        }
    }
}
