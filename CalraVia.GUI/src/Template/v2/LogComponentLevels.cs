namespace CalraVia.GUI.Template.v2
{
    /// <summary>
    /// What a GUI component writes to its log.
    /// </summary>
    public enum LogComponentLevels
    {
        None,
        WarningsAndErrors,
        All
    }
}
