using System.IO;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// Text table of a module; with TextID set it answers the keys instead of the texts, so a
    /// translator can see which key each text on the screen comes from.
    /// </summary>
    public class BTResourceManager : TxtResourceManager
    {
        public BTResourceManager(TextReader reader)
            : base(reader)
        {
        }

        public bool TextID { get; set; }

        public override string GetString(string key)
        {
            string text = base.GetString(key);
            return TextID && text != null ? key : text;
        }

        /// <summary>
        /// The text of the key filled with the arguments; "NOSTRING" and the key when the table
        /// has no such key.
        /// </summary>
        public string GetString(string key, string[] args)
        {
            string text = GetString(key);
            return text == null ? "NOSTRING " + key : string.Format(text, args);
        }
    }
}
