using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.Core.SDCCore.Interfaces
{
    /// <summary>
    /// A component changed the project document.
    /// </summary>
    public delegate void ProjectModifiedEventHandler(object sender, int managerId, XmlDocument projectXml);

    /// <summary>
    /// Why the project document is handed to a component.
    /// </summary>
    public enum SetProjectXmlAction
    {
        None,
        First,
        CopyCut,
        Paste
    }

    /// <summary>
    /// A component whose items can be hidden and shown.
    /// </summary>
    public interface IFilterable
    {
        bool IsFilterable();

        void SetFilterable(bool filterable);

        /// <summary>
        /// Shows and hides the items; true when the caller must redraw.
        /// </summary>
        bool Filter(List<GUIItemStatus> itemStatus);
    }

    /// <summary>
    /// A component that shows live values.
    /// </summary>
    public interface IUpdatable
    {
        bool IsUpdatable();

        void SetUpdatable(bool updatable);

        void Update(Hashtable values, bool needRedraw);
    }

    /// <summary>
    /// A component that takes extra localization strings from the host.
    /// </summary>
    public interface ILocalizable
    {
        void SetLocalizationString(List<string> localizationStrings);

        List<string> GetLocalizationString();
    }

    /// <summary>
    /// A component that follows a language change.
    /// </summary>
    public interface ILanguageChangeable
    {
        void ChangeLanguage(string langCode, TxtResourceManager newMasterRes);
    }

    /// <summary>
    /// A component linked to another one of its step (a tree and its parameter grid).
    /// </summary>
    public interface ILinkable
    {
        int? GetLinkedComponentId();

        void SetLinkedComponentId(int? id);

        void SetSelectedObject(object obj);
    }

    /// <summary>
    /// A component that shows and edits the project document.
    /// </summary>
    public interface IManageProject
    {
        event ProjectModifiedEventHandler ProjectModified;

        void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action);

        bool ExistsProject();

        /// <summary>
        /// Leaf of the project -> List&lt;string&gt; of descriptions.
        /// </summary>
        Hashtable GetLeafDescription();

        bool DoesManageValidityItem(ValidityItem item, out object obj);

        ProjectValidity GetCustomErrors();
    }

    /// <summary>
    /// A component that shows the result of a validation.
    /// </summary>
    public interface IManageValidationResult
    {
        object ValidityItemDoubleClicked(ValidityItem item);

        void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic);
    }

    /// <summary>
    /// A component that runs while its step is shown.
    /// </summary>
    public interface IStartStop
    {
        void Start();

        void Stop();

        bool IsRunning();
    }

    /// <summary>
    /// A component that shows a busy cursor.
    /// </summary>
    public interface IWaiting
    {
        void StartWait();

        void StopWait();
    }
}
