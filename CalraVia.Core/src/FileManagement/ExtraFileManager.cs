using System.IO;
using CalraVia.Core.Utils;
using Ionic.Zip;

namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// Builds extra files: an extra (".xtz") is a zip, protected by the extra password, of content
    /// files and of its descriptor (see ExtraXmlInfo).
    /// </summary>
    public static class ExtraFileManager
    {
        /// <summary>
        /// Builds the extra of the files of srcDir (all of them) into outDir, named after the
        /// descriptor; returns its path.
        /// </summary>
        public static string BuildExtraFile(string srcDir, string outDir, string pwd, ExtraXmlInfo info)
        {
            return BuildExtraFile(srcDir, outDir, pwd, info, false, false, "*");
        }

        /// <summary>
        /// Builds the extra of the files of srcDir that match the filter (with the subfolders when
        /// recursive) into outDir, named after the descriptor; returns its path. An extra already
        /// there is replaced.
        /// </summary>
        public static string BuildExtraFile(string srcDir, string outDir, string pwd, ExtraXmlInfo info, bool recursive, bool keepFolders, string filter)
        {
            string extraPath = Path.Combine(outDir, info.Name + BTFileInfo.ExtraExtension);
            using (ZipFile zip = new ZipFile())
            {
                BTUtil.AddFolder(zip, pwd, srcDir, filter, recursive, keepFolders, Path.GetFullPath(extraPath));
                zip.AddEntry(ExtraXmlInfo.DescriptorName, info.ToXml());

                BTUtil.SafeDeleteFile(extraPath);
                zip.Save(extraPath);
            }

            return extraPath;
        }

        /// <summary>
        /// Extracts the content of an extra (its descriptor included) into destDir.
        /// </summary>
        public static void GetExtraContent(BTFileInfo extra, string destDir, string pwd)
        {
            BTUtil.UnzipAll(extra.FullPath, pwd, destDir);
        }
    }
}
