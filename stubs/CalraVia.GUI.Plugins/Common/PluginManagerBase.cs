// Stand-in for the product's plug-in editor library (CalraVia.GUI.Plugins): what a host knows of a
// value editor.
using System.Collections;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.Plugins.Common
{
    /// <summary>
    /// A value editor: the host gives it the current value (a list or an XML text), shows it, and
    /// reads back the answer and the value the user left.
    /// </summary>
    public abstract class PluginManagerBase
    {
        /// <summary>
        /// The application's theme, applied to every editor dialog shown afterwards.
        /// </summary>
        public static BTThemeParser ThemeParser { protected get; set; }

        public abstract void SetValues(ArrayList values);

        public abstract ArrayList GetValues();

        public abstract void SetXmlData(string xmlData);

        public abstract string GetXmlData();

        /// <summary>
        /// The value as one line of text, for a grid cell.
        /// </summary>
        public abstract string GetDescription();

        /// <summary>
        /// Shows the editor; returns when the user closes it.
        /// </summary>
        public abstract void Show();

        public abstract Response GetResponse();
    }
}
