namespace CalraVia.GalviVex.Resources
{
    /// <summary>
    /// Names of the text tables embedded in the assembly (Resources/GalviVex.strings.&lt;lang&gt;).
    /// </summary>
    internal static class ResourceTables
    {
        internal const string RESOURCE_SET = "GalviVex.Resources";

        internal const string TABLE_NAME = "GalviVex.strings.{0}";
    }
}
