// Stand-in for the third-party INI settings library AMS.Profile (class Ini), which no package
// registry serves. Only the members the project calls are here; the reading and writing of the
// file is handed on to the ini-parser-netstandard package.
using System.IO;
using IniParser;
using IniParser.Model;

namespace AMS.Profile
{
    /// <summary>
    /// An INI file: every call reads the file again, and every write saves it at once.
    /// </summary>
    public class Ini
    {
        private readonly string _path;
        private readonly FileIniDataParser _parser = new FileIniDataParser();

        public Ini(string path)
        {
            _path = path;
        }

        public void SetValue(string section, string entry, object value)
        {
            IniData data = Read();
            data[section][entry] = value == null ? string.Empty : value.ToString();
            _parser.WriteFile(_path, data);
        }

        /// <summary>
        /// The entry's text, or null when the section or the entry is missing.
        /// </summary>
        public object GetValue(string section, string entry)
        {
            IniData data = Read();
            return HasEntry(data, section, entry) ? data[section][entry] : null;
        }

        public bool HasEntry(string section, string entry)
        {
            return HasEntry(Read(), section, entry);
        }

        private static bool HasEntry(IniData data, string section, string entry)
        {
            return data.Sections.ContainsSection(section) && data[section].ContainsKey(entry);
        }

        private IniData Read()
        {
            return File.Exists(_path) ? _parser.ReadFile(_path) : new IniData();
        }
    }
}
