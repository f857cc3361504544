using System.Collections.Generic;
using CalraVia.Core.ParametersManagement;

namespace CalraVia.GUIMasterCommon
{
	/// <summary>
	/// The main window asks the director whether it may switch to a language.
	/// </summary>
	public delegate bool GUIAskUserEventHandler(string language);

	/// <summary>
	/// The main window was closed; doSave is true when the user asked to save the project.
	/// </summary>
	public delegate void GUIClosedEventHandler(object sender, bool doSave);

	/// <summary>
	/// The user picked a language; the director answers whether it was applied.
	/// </summary>
	public delegate bool GUILanguageChangedEventHandler(object sender, string languageCode);

	/// <summary>
	/// A command of the main window, with its argument (none, save as, a file name, on/off).
	/// </summary>
	public delegate void GUICommandEventHandler(object sender, object arg);

	/// <summary>
	/// The user changed which Modbus nodes are shown.
	/// </summary>
	public delegate void GUIModBasNodesVisibilityEventHandler(object sender, List<GenericTreeItem> nodes);
}
