using System;

using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex
{
	/// <summary>
	/// A part of the component asks for a message to be logged.
	/// </summary>
	internal delegate void LogRequiredEventHandler(object sender, string message);

	/// <summary>
	/// A part of the component asks for an exception to be logged.
	/// </summary>
	internal delegate void LogExceptionRequiredEventHandler(object sender, string sourceDescription, Exception ex);

	/// <summary>
	/// The scenario editor of the parameter was closed.
	/// </summary>
	internal delegate void EditorScenarioClosedEventHandler(Parameter p);
}
