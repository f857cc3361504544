using System.IO;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// The scenario of an editor-scenario parameter: the file the scenario editor opens and saves.
    /// </summary>
    internal class EditorScenarioInfo
    {
        internal EditorScenarioInfo(string projectName, string scenarioFilePath)
        {
            ProjectName = projectName;
            FileToOpen = scenarioFilePath;
        }

        internal string ProjectName { get; private set; }

        internal string FileToOpen { get; private set; }

        /// <summary>
        /// True once the scenario editor has saved the scenario file.
        /// </summary>
        internal bool IsConfigured
        {
            get { return File.Exists(FileToOpen); }
        }
    }
}
