/*
 * Groups constant strings used within the assembly: configuration, project and zip file names, a
 * file filter, a context name and three Pwd values.
 */
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUIDirector.Utilities
{
    public class GUIDirectorConstants
    {
		internal const string DefaultPwd= "<DEFAULT_PASSWORD>";
		internal const string ExtraPwd = "<EXTRA_PASSWORD>";
		internal const string CONFXML = "conf.xml";
		internal const string PROJECTXML = "project.xml";
		internal const string PROJECTXML_UPLOAD = "projectUpload.xml";
		internal const string CONFZIP="conf.zip";
		/// <summary>
		/// Under Windows wildcard rules, this pattern matches every file name.
		/// </summary>
		internal const string ConfContentFilter ="*.*";
		internal const string MatricialDigitalContext = "MatricialDigital";
		internal const string TeguiPwd = "<TEGUI_PASSWORD>";
    }
}
