// Stand-in for the language packages of the localization portal, which cannot be had. The portal is a
// folder (LocalizationGUILauncher.PortalFolder); a package is an .lpz file in it, a zip holding a manifest
// package.xml and, beside it at the root of the zip, the files it names:
//
//   <package name="Western">
//     <language id="en"><unicodeRange>0020-007E</unicodeRange></language>
//     <language id="it"><unicodeRange>0020-007E</unicodeRange><unicodeRange>00A0-00FF</unicodeRange></language>
//     <device code="PLS01"><file>western.xtz</file></device>
//     <device code="PLS02"><file>western.zip</file></device>
//   </package>
//
// name is the package name; each language has its culture code and the Unicode ranges its texts use
// (written as they are, passed on unchanged); each device code lists the file names that device takes.
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Xml;
using BTLocalizerGUI.LocalizerWCF;

namespace calravia.common.BTLocalizer
{
    /// <summary>
    /// One .lpz file of the portal, read for a list of devices.
    /// </summary>
    internal class LpzPackage
    {
        internal const string ManifestName = "package.xml";

        private LpzPackage(string path, LPZFile lpz)
        {
            FilePath = path;
            Lpz = lpz;
        }

        internal string FilePath { get; private set; }

        internal LPZFile Lpz { get; private set; }

        /// <summary>
        /// The packages of the portal folder that have files for at least one of the devices.
        /// </summary>
        internal static List<LpzPackage> ReadPortal(string portalFolder, List<Device> devices)
        {
            List<LpzPackage> packages = new List<LpzPackage>();
            if (!Directory.Exists(portalFolder))
                return packages;

            string[] paths = Directory.GetFiles(portalFolder, "*.lpz");
            System.Array.Sort(paths);
            foreach (string path in paths)
            {
                LPZFile lpz = ReadManifest(path, devices);
                if (lpz.FilesForDevice.Count > 0)
                    packages.Add(new LpzPackage(path, lpz));
            }
            return packages;
        }

        private static LPZFile ReadManifest(string path, List<Device> devices)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            using (ZipArchive zip = ZipFile.OpenRead(path))
            {
                ZipArchiveEntry entry = zip.GetEntry(ManifestName);
                if (entry == null)
                    throw new InvalidDataException(string.Format("{0} holds no {1}", path, ManifestName));
                using (Stream manifest = entry.Open())
                {
                    doc.Load(manifest);
                }
            }

            LPZFile lpz = new LPZFile();
            lpz.PackageName = doc.DocumentElement.GetAttribute("name");
            lpz.UnicodeRangeList = new List<string>();
            lpz.SupportedLanguages = new List<SupportedLanguage>();
            lpz.FilesForDevice = new List<FileForDevice>();

            foreach (XmlElement language in doc.SelectNodes("package/language"))
            {
                SupportedLanguage supported = new SupportedLanguage();
                supported.Id = language.GetAttribute("id");
                supported.UnicodeRange = new List<string>();
                foreach (XmlElement range in language.SelectNodes("unicodeRange"))
                {
                    string text = range.InnerText.Trim();
                    supported.UnicodeRange.Add(text);
                    if (!lpz.UnicodeRangeList.Contains(text))
                        lpz.UnicodeRangeList.Add(text);
                }
                lpz.SupportedLanguages.Add(supported);
            }

            foreach (XmlElement device in doc.SelectNodes("package/device"))
            {
                string code = device.GetAttribute("code");
                if (!devices.Exists(d => d.Code == code))
                    continue;
                foreach (XmlElement file in device.SelectNodes("file"))
                {
                    string name = file.InnerText.Trim();
                    if (!lpz.FilesForDevice.Exists(f => f.Name == name))
                        lpz.FilesForDevice.Add(new FileForDevice { Name = name });
                }
            }
            return lpz;
        }

        /// <summary>
        /// Empties the folder, then leaves in it the package's files for the devices.
        /// </summary>
        internal void Extract(string folder)
        {
            Directory.CreateDirectory(folder);
            foreach (string file in Directory.GetFiles(folder))
                File.Delete(file);
            foreach (string dir in Directory.GetDirectories(folder))
                Directory.Delete(dir, true);

            using (ZipArchive zip = ZipFile.OpenRead(FilePath))
            {
                foreach (FileForDevice file in Lpz.FilesForDevice)
                {
                    ZipArchiveEntry entry = zip.GetEntry(file.Name);
                    if (entry == null)
                        throw new InvalidDataException(string.Format("{0} names {1} but does not hold it", FilePath, file.Name));
                    entry.ExtractToFile(Path.Combine(folder, file.Name), true);
                }
            }
        }

        public override string ToString()
        {
            return string.Format("{0} ({1})", Lpz.PackageName, Path.GetFileName(FilePath));
        }
    }
}
