// Stand-in for the data classes of the localization portal client (namespace BTLocalizerGUI.LocalizerWCF),
// which cannot be had: a language package, its languages, the devices and the files for them, and the
// outcome of a call to the launcher.
using System.Collections.Generic;

namespace BTLocalizerGUI.LocalizerWCF
{
    /// <summary>
    /// A language package (.lpz) of the portal, as described by its package.xml.
    /// </summary>
    public class LPZFile
    {
        public string PackageName { get; set; }

        /// <summary>
        /// The Unicode ranges of all its languages, each once.
        /// </summary>
        public List<string> UnicodeRangeList { get; set; }

        public List<SupportedLanguage> SupportedLanguages { get; set; }

        /// <summary>
        /// The package's files for the devices the dialog was shown for.
        /// </summary>
        public List<FileForDevice> FilesForDevice { get; set; }

        public override string ToString()
        {
            return PackageName;
        }
    }

    /// <summary>
    /// A language of a package (a culture code such as "it") and the Unicode ranges its texts use.
    /// </summary>
    public class SupportedLanguage
    {
        public string Id { get; set; }

        public List<string> UnicodeRange { get; set; }

        public override string ToString()
        {
            return Id;
        }
    }

    /// <summary>
    /// A device the packages are looked up for, by its code.
    /// </summary>
    public class Device
    {
        public string Code { get; set; }
    }

    /// <summary>
    /// A file of a package, by name, left in the portal-interface folder when the package is chosen.
    /// </summary>
    public class FileForDevice
    {
        public string Name { get; set; }
    }

    /// <summary>
    /// How the last call to the launcher went.
    /// </summary>
    public class OperationResult
    {
        public bool Success { get; set; }

        public string Message { get; set; }

        public string StackTrace { get; set; }
    }
}
