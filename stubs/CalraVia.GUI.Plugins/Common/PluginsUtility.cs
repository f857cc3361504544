// Stand-in for the product's plug-in editor library (CalraVia.GUI.Plugins): one plain editor behind
// every editor class of the library.
using System;
using System.Collections;
using System.Windows.Forms;

namespace CalraVia.GUI.Plugins.Common
{
    /// <summary>
    /// Keeps the value as text (a list given to SetValues is one item a line, XML data is kept as
    /// it is) and lets the user change it in a modal PluginEditorForm.
    /// </summary>
    public class PluginsUtility : PluginManagerBase
    {
        private readonly string _title;
        private string _text = string.Empty;
        private Response _response = Response.Cancel;

        /// <param name="title">The caption of the editor dialog.</param>
        public PluginsUtility(string title)
        {
            _title = title;
        }

        public override void SetValues(ArrayList values)
        {
            string[] items = new string[values.Count];
            for (int i = 0; i < values.Count; i++)
            {
                items[i] = Convert.ToString(values[i]);
            }
            _text = string.Join(Environment.NewLine, items);
        }

        /// <summary>
        /// One item a line of the value; an empty value gives one empty item.
        /// </summary>
        public override ArrayList GetValues()
        {
            return new ArrayList(_text.Split(new string[] { "\r\n", "\n" }, StringSplitOptions.None));
        }

        public override void SetXmlData(string xmlData)
        {
            _text = xmlData ?? string.Empty;
        }

        public override string GetXmlData()
        {
            return _text;
        }

        public override string GetDescription()
        {
            return string.Join(", ", GetValues().ToArray());
        }

        /// <summary>
        /// Shows the dialog modally; Apply keeps the text the user left, Cancel the value as it was.
        /// </summary>
        public override void Show()
        {
            using (PluginEditorForm form = new PluginEditorForm(_title, _text))
            {
                if (ThemeParser != null)
                {
                    ThemeParser.ApplyTheme(form);
                }
                _response = form.ShowDialog() == DialogResult.OK ? Response.Apply : Response.Cancel;
                if (_response == Response.Apply)
                {
                    _text = form.ValueBox.Text;
                }
            }
        }

        public override Response GetResponse()
        {
            return _response;
        }
    }
}
