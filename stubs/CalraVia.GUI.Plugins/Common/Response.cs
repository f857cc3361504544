// Stand-in for the product's plug-in editor library (CalraVia.GUI.Plugins): the answer of an editor.

namespace CalraVia.GUI.Plugins.Common
{
    /// <summary>
    /// How the user closed a value editor.
    /// </summary>
    public enum Response
    {
        Apply,
        Cancel
    }
}
