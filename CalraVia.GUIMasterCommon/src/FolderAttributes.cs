namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Folder permanence attribute
    /// </summary>
    public enum FolderAttributes
    {
        /// <summary>
        /// Temporary folder (folder content is erased after GUImaster running)
        /// </summary>
        Temporary,

        /// <summary>
        /// Permanent folder (folder content is never erased)
        /// </summary>
        Permanent,

        /// <summary>
        /// Session folders (folder content is erased only in project closing) 
        /// </summary>
        Session
    }
}
