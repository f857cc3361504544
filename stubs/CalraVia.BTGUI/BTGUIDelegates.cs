// Stand-in for the delegates and enums of the product's embedded project editor (CalraVia.BTGUI),
// which is not in the repository: only those the step panel uses.
using System.Xml;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTGUI
{
    /// <summary>
    /// What changed the project document.
    /// </summary>
    public enum ModificationSource
    {
        ValueChanged,
        Cut,
        Paste
    }

    /// <summary>
    /// Where Navigate moves the selection: the next or previous element, the parent, the first child.
    /// </summary>
    public enum Destination
    {
        Ahead,
        Back,
        Up,
        Down
    }

    /// <summary>
    /// The user changed the project document; args is the element or attribute concerned.
    /// </summary>
    public delegate void ProjectModifiedEventHandler(object sender, ModificationSource sourceType, object args, bool mustCheckProjectValidity, XmlDocument doc);

    public delegate void DrawingInProgressEventHandler();

    public delegate void ProjectValidationCompletedHandler(object sender, ProjectValidity value);

    public delegate void NewCfgFileGeneratedHandler(object sender, BTFileInfo file);

    /// <summary>
    /// Which of the navigation and clipboard commands can act on the selection.
    /// </summary>
    public delegate void BTGUIButtonsStatusChangedHandler(object sender, bool? backEnabled, bool? aheadEnabled, bool? upEnabled, bool? downEnabled, bool? copyEnabled, bool? cutEnabled, bool? pasteEnabled);
}
