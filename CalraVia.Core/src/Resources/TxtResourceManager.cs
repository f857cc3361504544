using System.Collections.Generic;
using System.IO;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// A table of texts by key, read from plain text of "key=value" lines. Empty lines and lines
    /// starting with '#' are skipped; "\n" in a value stands for a line break.
    /// </summary>
    public class TxtResourceManager
    {
        private readonly Dictionary<string, string> _texts = new Dictionary<string, string>();

        public TxtResourceManager(TextReader reader)
        {
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                int separator = line.IndexOf('=');
                if (line.Trim().Length == 0 || line.TrimStart().StartsWith("#") || separator < 0)
                    continue;

                _texts[line.Substring(0, separator).Trim()] = line.Substring(separator + 1).Replace("\\n", "\n");
            }
        }

        /// <summary>
        /// The text of the key, or null when the table has no such key.
        /// </summary>
        public virtual string GetString(string key)
        {
            string text;
            return _texts.TryGetValue(key, out text) ? text : null;
        }
    }
}
