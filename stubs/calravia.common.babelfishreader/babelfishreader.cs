// Stand-in for the reader of interchange MHZ files (calravia.common.babelfishreader.core.babelfishreader),
// which cannot be had: the MHZ file is the project file of the home-automation configuration program,
// from which the main program imports the project name and the gateway's system address.
//
// The form read here is the plainest working one: an MHZ file is a plain XML file,
//
//   <interchange>
//     <project name="Villa Rossi">
//       <device ko="61" sysAddress="5" />
//       <device ko="1" sysAddress="12" />
//     </project>
//   </interchange>
//
// project/@name is the project name (required, not empty); each device has its configuration
// number (ko) and its system address (sysAddress). The gateway is the device configured as KO 61.
// Any other file (missing, not XML, another root, no project name) makes LoadInterchangeMHZ throw.
//
// The reader reads the file in place: it needs no temporary folder and no language (both kept by the
// constructor's signature, not used). With a log level above 0 it appends what it loaded, or why a
// file was refused, to babelfishreader.log in the log folder.
using System;
using System.Globalization;
using System.IO;
using System.Xml;

namespace calravia.common.babelfishreader.core
{
    /// <summary>
    /// Reads one interchange MHZ file at a time: load it, read the project name and the system
    /// addresses of its devices, close it.
    /// </summary>
    public class babelfishreader
    {
        private const string LogFileName = "babelfishreader.log";

        private readonly string _logFolder;
        private readonly int _logLevel;
        private XmlElement _project;

        public babelfishreader(string logFolder, int logLevel, string tempPath, string language)
        {
            _logFolder = logFolder;
            _logLevel = logLevel;
        }

        /// <summary>
        /// Loads an interchange MHZ file, replacing the one loaded before.
        /// </summary>
        /// <exception cref="InvalidDataException">The file is XML but not an interchange MHZ.</exception>
        public void LoadInterchangeMHZ(string mhzFile)
        {
            _project = null;
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.Load(mhzFile);

                XmlElement project = doc.SelectSingleNode("/interchange/project") as XmlElement;
                if (project == null || project.GetAttribute("name").Trim().Length == 0)
                    throw new InvalidDataException(mhzFile + " is not an interchange MHZ: no /interchange/project with a name");

                _project = project;
                Log("loaded " + mhzFile + ", project " + GetProjectName());
            }
            catch (Exception e)
            {
                Log("refused " + mhzFile + ": " + e.Message);
                throw;
            }
        }

        /// <summary>
        /// The name of the loaded project.
        /// </summary>
        public string GetProjectName()
        {
            return Project.GetAttribute("name");
        }

        /// <summary>
        /// The system address of the device configured as the given KO, or null when the project
        /// has none.
        /// </summary>
        public string GetSysAddress(int ko)
        {
            XmlElement device = Project.SelectSingleNode(
                "device[@ko='" + ko.ToString(CultureInfo.InvariantCulture) + "']") as XmlElement;
            if (device == null || !device.HasAttribute("sysAddress"))
                return null;
            return device.GetAttribute("sysAddress");
        }

        /// <summary>
        /// Forgets the loaded file.
        /// </summary>
        public void CloseInterchangeXML()
        {
            _project = null;
        }

        private XmlElement Project
        {
            get
            {
                if (_project == null)
                    throw new InvalidOperationException("No interchange MHZ loaded");
                return _project;
            }
        }

        private void Log(string message)
        {
            if (_logLevel <= 0)
                return;
            Directory.CreateDirectory(_logFolder);
            File.AppendAllText(Path.Combine(_logFolder, LogFileName),
                DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + " " + message + Environment.NewLine);
        }
    }
}
