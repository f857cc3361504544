// Stand-in for a device of the main program (a BTesu or Pelsario device, reached over USB, serial
// or Ethernet by the protocol libraries): here the device is a folder on this machine, named by
// the environment variable CALRAVIA_DEVICE_FOLDER (default: CalraViaDevice in the temporary
// folder). The protocol manager and wizard stand-ins run their operations on it. Layout:
//   configuration/<name>    the configuration archive the last download sent (conf.zip)
//   extras/<dir>/<name>     the extra files sent, by the directory of their descriptor
//   files.xml               the device's table of the files above: kind and password (an
//                           extra's descriptor is read from the extra itself)
//   rxqueue/<name>          requests received (the files of an upload request) until cleaned
//   firmware.version        the version the last firmware update installed
// Nothing is canned: what an upload returns is what a download stored.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using CalraVia.Core.FileManagement;

namespace FolderDevice
{
    /// <summary>
    /// The device folder and the operations a device does on it. Each operation returns the text
    /// the dialog shows as its result, and throws when it fails.
    /// </summary>
    public class Device
    {
        /// <summary>
        /// Environment variable naming the device folder.
        /// </summary>
        public const string FolderVariable = "CALRAVIA_DEVICE_FOLDER";

        private const string ConfigurationFolder = "configuration";
        private const string ExtrasFolder = "extras";
        private const string QueueFolder = "rxqueue";
        private const string TableName = "files.xml";
        private const string VersionName = "firmware.version";

        private readonly string _root;

        public Device()
        {
            string folder = Environment.GetEnvironmentVariable(FolderVariable);
            _root = string.IsNullOrEmpty(folder) ? Path.Combine(Path.GetTempPath(), "CalraViaDevice") : folder;
            Directory.CreateDirectory(_root);
        }

        public string Root
        {
            get { return _root; }
        }

        #region Operations

        /// <summary>
        /// A download: stores the files sent. The configuration archive always replaces the one held.
        /// With transmit rules, an extra is stored only when a rule for its directory applies and is
        /// not Delete, and Replace/Delete empty their directory first; with no rules every file is
        /// stored. A file replaces the one of the same name in its directory.
        /// </summary>
        public string Store(IEnumerable<BTFileInfo> files, IList<DeviceRule> txRules)
        {
            List<BTFileInfo> sent = files.Where(f => f != null).ToList();
            bool withConfiguration = sent.Any(IsConfiguration);
            List<DeviceRule> rules = txRules.Where(r => !r.ConfDependent || withConfiguration).ToList();
            List<BTFileInfo> held = ReadTable();

            foreach (DeviceRule rule in rules.Where(r => r.TxAction != TxAction.None))
            {
                Remove(held, h => !IsConfiguration(h) && DirOf(h) == rule.Dir);
            }

            List<string> stored = new List<string>();
            foreach (BTFileInfo file in sent)
            {
                bool configuration = IsConfiguration(file);
                string dir = DirOf(file);
                if (!configuration && txRules.Count > 0 && !rules.Any(r => r.Dir == dir && r.TxAction != TxAction.Delete))
                {
                    continue;
                }

                Remove(held, h => configuration ? IsConfiguration(h) : !IsConfiguration(h) && DirOf(h) == dir && h.Name == file.Name);
                string folder = Path.Combine(_root, configuration ? ConfigurationFolder : Path.Combine(ExtrasFolder, dir));
                Directory.CreateDirectory(folder);
                File.Copy(file.FullPath, Path.Combine(folder, file.Name), true);
                held.Add(new BTFileInfo(folder, file.Name, file.Pwd, file.FileType) { ExtraXmlInfo = file.ExtraXmlInfo });
                stored.Add(Relative(held[held.Count - 1]));
            }

            WriteTable(held);
            return stored.Count == 0 ? "Nothing stored" : "Stored " + string.Join(", ", stored);
        }

        /// <summary>
        /// An upload: copies into destFolder, and adds to received, the files held that are asked
        /// for: the configuration archive when withConfiguration, and the extras of the directories
        /// the receive rules Get (with no rules, the directories of the files asked). Fails when
        /// the device holds none of them.
        /// </summary>
        public string Fetch(IEnumerable<BTFileInfo> asked, IList<DeviceRule> rxRules, bool withConfiguration, string destFolder, List<BTFileInfo> received)
        {
            List<string> dirs = rxRules.Count > 0
                ? rxRules.Where(r => r.RxAction == RxAction.Get).Select(r => r.Dir).ToList()
                : asked.Where(f => f != null).Select(DirOf).ToList();

            Directory.CreateDirectory(destFolder);
            foreach (BTFileInfo file in ReadTable())
            {
                if (IsConfiguration(file) ? withConfiguration : dirs.Contains(DirOf(file)))
                {
                    File.Copy(file.FullPath, Path.Combine(destFolder, file.Name), true);
                    received.Add(new BTFileInfo(destFolder, file.Name, file.Pwd, file.FileType) { ExtraXmlInfo = file.ExtraXmlInfo });
                }
            }

            if (received.Count == 0)
            {
                throw new InvalidOperationException("The device holds none of the files asked for");
            }
            return "Received " + string.Join(", ", received.Select(f => f.Name));
        }

        /// <summary>
        /// A request: the files sent wait in the received queue (they do not change what is held).
        /// </summary>
        public string Queue(IEnumerable<BTFileInfo> files)
        {
            string folder = Path.Combine(_root, QueueFolder);
            Directory.CreateDirectory(folder);
            List<string> names = new List<string>();
            foreach (BTFileInfo file in files.Where(f => f != null))
            {
                File.Copy(file.FullPath, Path.Combine(folder, file.Name), true);
                names.Add(file.Name);
            }
            return "Request received: " + string.Join(", ", names);
        }

        public string CleanRxQueue()
        {
            string folder = Path.Combine(_root, QueueFolder);
            int count = Directory.Exists(folder) ? Directory.GetFiles(folder).Length : 0;
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
            return string.Format("Received queue emptied ({0} files)", count);
        }

        /// <summary>
        /// Records the firmware version (the files of the update are stored by Store).
        /// </summary>
        public string InstallFirmware(string version)
        {
            if (string.IsNullOrEmpty(version))
            {
                throw new InvalidOperationException("No firmware version to install");
            }
            File.WriteAllText(Path.Combine(_root, VersionName), version);
            return "Firmware version " + version + " installed";
        }

        /// <summary>
        /// A restart: what the device holds is kept.
        /// </summary>
        public string Reboot()
        {
            return string.Format("Restarted: firmware {0}, {1} files held", FirmwareVersion ?? "none", ReadTable().Count);
        }

        /// <summary>
        /// The device information: the model (the device codes it answers to; null codes are left
        /// out), the firmware version and the files it holds.
        /// </summary>
        public string Describe(string deviceId, string usbCode, string ethernetCode)
        {
            List<string> model = new List<string>();
            if (deviceId != null)
            {
                model.Add("ID " + deviceId);
            }
            if (usbCode != null)
            {
                model.Add("USB " + usbCode);
            }
            if (ethernetCode != null)
            {
                model.Add("Ethernet " + ethernetCode);
            }

            List<BTFileInfo> held = ReadTable();
            return string.Format("Model: {0}{1}Firmware: {2}{1}Files: {3}",
                                 string.Join(", ", model),
                                 Environment.NewLine,
                                 FirmwareVersion ?? "none installed",
                                 held.Count == 0 ? "none" : string.Join(", ", held.Select(Relative)));
        }

        /// <summary>
        /// The version the last firmware update installed; null before any.
        /// </summary>
        public string FirmwareVersion
        {
            get
            {
                string path = Path.Combine(_root, VersionName);
                return File.Exists(path) ? File.ReadAllText(path).Trim() : null;
            }
        }

        #endregion

        #region File table

        private static bool IsConfiguration(BTFileInfo file)
        {
            return file.FileType == BTFileInfo.BTFileType.CONFZIP;
        }

        private static string DirOf(BTFileInfo file)
        {
            return file.ExtraXmlInfo == null || file.ExtraXmlInfo.Dir == null ? string.Empty : file.ExtraXmlInfo.Dir.Trim();
        }

        private string Relative(BTFileInfo file)
        {
            return file.FullPath.Substring(_root.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
        }

        private static void Remove(List<BTFileInfo> held, Func<BTFileInfo, bool> match)
        {
            foreach (BTFileInfo file in held.Where(match).ToList())
            {
                File.Delete(file.FullPath);
                held.Remove(file);
            }
        }

        private List<BTFileInfo> ReadTable()
        {
            List<BTFileInfo> held = new List<BTFileInfo>();
            string path = Path.Combine(_root, TableName);
            if (!File.Exists(path))
            {
                return held;
            }

            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            foreach (XmlElement e in doc.DocumentElement.SelectNodes("file"))
            {
                BTFileInfo file = new BTFileInfo(Path.Combine(_root, e.GetAttribute("folder")), e.GetAttribute("name"), e.GetAttribute("pwd"),
                                                 (BTFileInfo.BTFileType)Enum.Parse(typeof(BTFileInfo.BTFileType), e.GetAttribute("type")));
                file.CreateExtraXMLFileInfo();
                held.Add(file);
            }
            return held;
        }

        private void WriteTable(List<BTFileInfo> held)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement device = (XmlElement)doc.AppendChild(doc.CreateElement("device"));
            foreach (BTFileInfo file in held)
            {
                XmlElement e = (XmlElement)device.AppendChild(doc.CreateElement("file"));
                e.SetAttribute("folder", Path.GetDirectoryName(Relative(file)));
                e.SetAttribute("name", file.Name);
                e.SetAttribute("pwd", file.Pwd ?? string.Empty);
                e.SetAttribute("type", file.FileType.ToString());
            }
            doc.Save(Path.Combine(_root, TableName));
        }

        #endregion
    }
}
