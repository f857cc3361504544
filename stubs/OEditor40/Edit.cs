// Stand-in for the scenario editor program of the CalraVia brand (the COM class OEditor40.Edit),
// as a plain managed class with the members the parameter grid (CalraVia.GalviVex) sets and calls.
//
// The scenario file is plain text, one scenario a line: its name, a semicolon, and what it does
// ("Good night;lights off, shutters down"). Blank lines are skipped.
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace OEditor40
{
    /// <summary>
    /// The scenario editor: shows the scenario file FileToOpen in a ScenarioForm, and exports its
    /// scenarios as CSV. The settings of the host (language, gateway) are kept and not used.
    /// </summary>
    public class Edit
    {
        private ScenarioForm _window;

        public string FileToOpen { get; set; }

        public string ParentEXEname { get; set; }

        public bool TEXTID { get; set; }

        public string ParentLang { get; set; }

        /// <summary>
        /// True: Show returns when the user closes the editor.
        /// </summary>
        public bool Modal { get; set; }

        /// <summary>
        /// The caption of the editor.
        /// </summary>
        public string ProjectName { get; set; }

        public int GotoBusIN { get; set; }

        public string MHZProjectFile { get; set; }

        public int KOGateway { get; set; }

        public int SysAddressGateway { get; set; }

        public bool EnabledBabelfish { get; set; }

        /// <summary>
        /// Closes the editor window a Show that was not modal left open.
        /// </summary>
        public void Reset()
        {
            if (_window != null)
            {
                _window.Close();
                _window = null;
            }
        }

        /// <summary>
        /// Shows the scenario file; Save writes the text back to it.
        /// </summary>
        public void Show()
        {
            ScenarioForm form = new ScenarioForm(ProjectName, FileToOpen);
            if (Modal)
            {
                using (form)
                {
                    form.ShowDialog();
                }
            }
            else
            {
                _window = form;
                form.Show();
            }
        }

        /// <summary>
        /// Writes one CSV row (name, what it does) for each scenario of fileToOpen into fileToSave.
        /// Returns 0 when done, 1 when fileToOpen is not there, 2 when a line has no semicolon and 3
        /// when a scenario has no name or does nothing; on 2 and 3 nothing is written.
        /// </summary>
        public int MAKECSV(ref string fileToOpen, ref string fileToSave)
        {
            if (!File.Exists(fileToOpen))
            {
                return 1;
            }
            StringBuilder csv = new StringBuilder();
            foreach (string line in File.ReadAllLines(fileToOpen))
            {
                if (line.Trim().Length == 0)
                {
                    continue;
                }
                int separator = line.IndexOf(';');
                if (separator < 0)
                {
                    return 2;
                }
                string name = line.Substring(0, separator).Trim();
                string actions = line.Substring(separator + 1).Trim();
                if (name.Length == 0 || actions.Length == 0)
                {
                    return 3;
                }
                csv.AppendLine(CsvField(name) + "," + CsvField(actions));
            }
            File.WriteAllText(fileToSave, csv.ToString());
            return 0;
        }

        private static string CsvField(string text)
        {
            return "\"" + text.Replace("\"", "\"\"") + "\"";
        }
    }
}
