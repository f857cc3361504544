using System;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Flag enumeration for the status of a project. A project may have multiple statu at the same time
    /// </summary>
    [Flags]
    public enum ProjectStatus
    {
        /// <summary>
        /// Not initialized value of status
        /// </summary>
        Undefined = 0,

        /// <summary>
        /// Project has never been saved
        /// </summary>
        NotSaved = 1,

        /// <summary>
        /// Project has been saved and has no modification
        /// </summary>
        Saved = 2,

        /// <summary>
        /// Current project has some modifications, but it has never been saved with thi new modification
        /// </summary>
        Modified = 4,

        /// <summary>
        /// No status given: what shows the status stays as it is
        /// </summary>
        None = Undefined,

        /// <summary>
        /// Project has been saved and modified since
        /// </summary>
        SavedModified = Saved | Modified
    }
}
