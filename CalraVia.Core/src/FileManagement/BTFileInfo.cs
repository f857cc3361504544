using System;
using System.IO;
using Ionic.Zip;

namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// A file exchanged with a device: where it is, the password of its archive, its kind and, for an
    /// extra, the descriptor read from it.
    /// </summary>
    public class BTFileInfo
    {
        /// <summary>
        /// Kind of file. The configuration archive (conf.zip) is one value under three names.
        /// </summary>
        public enum BTFileType
        {
            GENERIC,
            EXTRA,
            CONFZIP,
            CONFIGURATION = CONFZIP,
            CfgFileType = CONFZIP
        }

        /// <summary>
        /// Extension of an extra file: an archive that carries its descriptor (see ExtraXmlInfo).
        /// </summary>
        public const string ExtraExtension = ".xtz";

        #region Constructors

        /// <summary>
        /// An empty entry; lists of files to receive hold such entries with only ExtraXmlInfo.Dir set.
        /// </summary>
        public BTFileInfo()
        {
        }

        /// <summary>
        /// A file by its full path; a name with the extra extension makes it an EXTRA, any other a
        /// GENERIC file.
        /// </summary>
        public BTFileInfo(string fullPath, string pwd)
            : this(Path.GetDirectoryName(fullPath), Path.GetFileName(fullPath), pwd, BTFileType.GENERIC)
        {
            if (IsExtra)
            {
                FileType = BTFileType.EXTRA;
            }
        }

        /// <summary>
        /// A file by its folder and name, with an empty descriptor (an extra's is read by
        /// CreateExtraXMLFileInfo), so lists matched by descriptor may hold a configuration archive.
        /// </summary>
        public BTFileInfo(string folder, string name, string pwd, BTFileType type)
        {
            Folder = folder;
            Name = name;
            Pwd = pwd;
            FileType = type;
            ExtraXmlInfo = new ExtraXmlInfo();
        }

        #endregion

        #region Properties

        public string Folder { get; set; }

        public string Name { get; set; }

        public string Pwd { get; set; }

        public BTFileType FileType { get; private set; }

        public ExtraXmlInfo ExtraXmlInfo { get; set; }

        /// <summary>
        /// Folder and name joined; null while either is missing.
        /// </summary>
        public string FullPath
        {
            get { return Folder == null || Name == null ? null : Path.Combine(Folder, Name); }
        }

        /// <summary>
        /// True when the name has the extra extension (whatever its case).
        /// </summary>
        public bool IsExtra
        {
            get { return Name != null && string.Equals(Path.GetExtension(Name), ExtraExtension, StringComparison.OrdinalIgnoreCase); }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Reads the descriptor of the extra into ExtraXmlInfo, extracting it in a temporary folder
        /// removed afterwards.
        /// </summary>
        public void CreateExtraXMLFileInfo()
        {
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            try
            {
                CreateExtraXMLFileInfo(folder);
            }
            finally
            {
                if (Directory.Exists(folder))
                {
                    Directory.Delete(folder, true);
                }
            }
        }

        /// <summary>
        /// Reads the descriptor of the extra into ExtraXmlInfo, extracting it (with Pwd) into the
        /// folder. A file that is not an extra (a configuration archive, an entry with no file) keeps
        /// the ExtraXmlInfo it has.
        /// </summary>
        public void CreateExtraXMLFileInfo(string extractFolder)
        {
            if (!IsExtra)
            {
                return;
            }

            Directory.CreateDirectory(extractFolder);
            using (ZipFile zip = ZipFile.Read(FullPath))
            {
                ZipEntry descriptor = zip[ExtraXmlInfo.DescriptorName];
                if (descriptor == null)
                {
                    throw new Exceptions.BTException(string.Format("{0} has no {1}", FullPath, ExtraXmlInfo.DescriptorName));
                }
                descriptor.ExtractWithPassword(extractFolder, ExtractExistingFileAction.OverwriteSilently, Pwd);
            }
            ExtraXmlInfo = ExtraXmlInfo.Load(Path.Combine(extractFolder, ExtraXmlInfo.DescriptorName));
        }

        /// <summary>
        /// A copy with its own descriptor.
        /// </summary>
        public BTFileInfo Clone()
        {
            BTFileInfo copy = (BTFileInfo)MemberwiseClone();
            copy.ExtraXmlInfo = ExtraXmlInfo == null ? null : ExtraXmlInfo.Clone();
            return copy;
        }

        #endregion
    }
}
