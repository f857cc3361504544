/*
 * Declares the handler signatures for changes to the project status and to the project file name.
 */
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.Managers
{
    internal delegate void ProjectFileStatusChangedEventHandler(ProjectStatus projectStatus);

    internal delegate void ProjectFileNameChangedEventHandler(string fileName);
}
