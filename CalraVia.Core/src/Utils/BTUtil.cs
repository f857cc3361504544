using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using CalraVia.Core.Resources;
using Ionic.Zip;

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
            All = 1,

            /// <summary>As All, clearing the read-only attribute of what is deleted.</summary>
            ClearReadOnlyAttributes = All | 2,

            /// <summary>As All, clearing the hidden attribute of what is deleted.</summary>
            ClearHiddenAttributes = All | 4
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
                if ((options & (DeleteOptions.ClearReadOnlyAttributes | DeleteOptions.ClearHiddenAttributes)) != DeleteOptions.All)
                {
                    foreach (string file in Directory.GetFiles(path, "*", SearchOption.AllDirectories))
                        File.SetAttributes(file, FileAttributes.Normal);
                }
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

        /// <summary>
        /// Copies the content of a folder into another (see CopyFolder).
        /// </summary>
        public static void copyDirectory(string sourcePath, string destPath)
        {
            CopyFolder(sourcePath, destPath);
        }

        /// <summary>
        /// Deletes a file; a missing file is not an error.
        /// </summary>
        public static void SafeDeleteFile(string path)
        {
            if (File.Exists(path))
            {
                File.SetAttributes(path, FileAttributes.Normal);
                File.Delete(path);
            }
        }

        /// <summary>
        /// Deletes a folder with its content; a missing folder is not an error.
        /// </summary>
        public static void SafeDeleteDirectory(string path)
        {
            if (Directory.Exists(path))
                Directory.Delete(path, true);
        }

        /// <summary>
        /// Writes the content of a stream to a file.
        /// </summary>
        public static void Copy(Stream source, string destFile)
        {
            using (FileStream dest = File.Create(destFile))
            {
                source.CopyTo(dest);
            }
        }

        #endregion

        #region Zip

        /// <summary>
        /// Zips the files of a folder (subfolders included) that match the filter, with a password
        /// (none when empty). The zip file itself is left out when it lies in the folder.
        /// </summary>
        public static void Zip(string zipFile, string password, string folder, string filter)
        {
            string fullZip = Path.GetFullPath(zipFile);
            using (ZipFile zip = new ZipFile())
            {
                AddFolder(zip, password, folder, filter, true, true, fullZip);
                zip.Save(fullZip + ".tmp");
            }
            SafeDeleteFile(fullZip);
            File.Move(fullZip + ".tmp", fullZip);
        }

        /// <summary>
        /// Adds the files of a folder that match the filter to a zip, with a password (none when
        /// empty), the subfolders when recursive (in their folders of the zip with keepFolders);
        /// the file leftOut (a full path) is not added.
        /// </summary>
        internal static void AddFolder(ZipFile zip, string password, string folder, string filter, bool recursive, bool keepFolders, string leftOut)
        {
            if (!string.IsNullOrEmpty(password))
                zip.Password = password;
            foreach (string file in Directory.GetFiles(folder, filter, recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
            {
                if (Path.GetFullPath(file) == leftOut)
                    continue;
                string entryDir = keepFolders ? Path.GetDirectoryName(file).Substring(folder.TrimEnd(Path.DirectorySeparatorChar).Length).Trim(Path.DirectorySeparatorChar) : string.Empty;
                zip.AddFile(file, entryDir);
            }
        }

        /// <summary>
        /// Extracts every entry of a zip into a folder, overwriting files.
        /// </summary>
        public static void UnzipAll(string zipFile, string password, string destFolder)
        {
            Unzip(zipFile, password, destFolder, string.Empty, true);
        }

        /// <summary>
        /// Extracts the entries whose name matches the filter (a file name pattern; empty for all),
        /// overwriting files; without full path, the entries land in the folder itself.
        /// </summary>
        public static void Unzip(string zipFile, string password, string destFolder, string filter, bool extractWithFullPath)
        {
            using (ZipFile zip = ZipFile.Read(zipFile))
            {
                foreach (ZipEntry entry in zip.Entries.Where(e => !e.IsDirectory).ToList())
                {
                    string name = Path.GetFileName(entry.FileName);
                    if (!string.IsNullOrEmpty(filter) && !MatchesFilter(name, filter))
                        continue;

                    string dest = Path.Combine(destFolder, extractWithFullPath ? entry.FileName : name);
                    Directory.CreateDirectory(Path.GetDirectoryName(dest));
                    Extract(entry, password, dest);
                }
            }
        }

        /// <summary>
        /// Extracts one file of a zip into a folder.
        /// </summary>
        public static void UnzipSingleFile(string zipFile, string password, string destFolder, string fileName)
        {
            UnzipSingleFile(zipFile, password, destFolder, fileName, false, true);
        }

        /// <summary>
        /// Extracts one file of a zip into a folder, by its name in any subfolder of the zip,
        /// matched with or without case; an existing file is replaced only with overwrite.
        /// </summary>
        public static void UnzipSingleFile(string zipFile, string password, string destFolder, string fileName, bool caseSensitive, bool overwrite)
        {
            using (ZipFile zip = ZipFile.Read(zipFile))
            {
                ZipEntry entry = zip.Entries.FirstOrDefault(e => string.Equals(Path.GetFileName(e.FileName), fileName,
                    caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase));
                if (entry == null)
                    throw new FileNotFoundException(fileName + " not found in " + zipFile, fileName);

                string dest = Path.Combine(destFolder, Path.GetFileName(entry.FileName));
                if (File.Exists(dest) && !overwrite)
                    return;
                Extract(entry, password, dest);
            }
        }

        /// <summary>
        /// Writes an entry to the file dest, with the password (none when empty).
        /// </summary>
        private static void Extract(ZipEntry entry, string password, string dest)
        {
            using (FileStream output = File.Create(dest))
            {
                if (string.IsNullOrEmpty(password))
                    entry.Extract(output);
                else
                    entry.ExtractWithPassword(output, password);
            }
        }

        private static bool MatchesFilter(string name, string filter)
        {
            string pattern = "^" + Regex.Escape(filter).Replace("\\*", ".*").Replace("\\?", ".") + "$";
            return Regex.IsMatch(name, pattern, RegexOptions.IgnoreCase);
        }

        #endregion

        #region Misc

        /// <summary>
        /// Finds an assembly that the runtime could not resolve in the given folders.
        /// </summary>
        public static Assembly ResolveAssembly(object sender, ResolveEventArgs args, List<string> folders)
        {
            string fileName = new AssemblyName(args.Name).Name + ".dll";
            foreach (string folder in folders ?? new List<string>())
            {
                string path = Path.Combine(folder, fileName);
                if (File.Exists(path))
                    return Assembly.LoadFrom(path);
            }

            return null;
        }

        /// <summary>
        /// One regular expression that accepts a text made only of the characters of the Unicode
        /// ranges ("0020-007E", or a single code "00A0"; hex).
        /// </summary>
        public static string ConvertToSingleRegExpr(List<string> unicodeRanges)
        {
            StringBuilder set = new StringBuilder();
            foreach (string range in unicodeRanges)
            {
                string[] codes = range.Split('-');
                set.Append(ToRegexChar(codes[0]));
                if (codes.Length > 1)
                    set.Append('-').Append(ToRegexChar(codes[1]));
            }

            return "^[" + set + "]*$";
        }

        private static string ToRegexChar(string hexCode)
        {
            return "\\u" + int.Parse(hexCode.Trim(), NumberStyles.HexNumber).ToString("X4");
        }

        #endregion
    }
}
