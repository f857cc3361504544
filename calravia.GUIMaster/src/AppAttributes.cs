namespace calravia.GUIMaster
{
    /// <summary>
    /// The application's settings the main window shows, taken from the director's table.
    /// </summary>
    internal static class AppAttributes
    {
        internal static string SoftwareFriendlyName { get; set; }
    }
}
