// Stand-in for the scenario editor program of the Calberix brand (the COM class ODesigner40.Edit).
// It has the members of the CalraVia brand's editor and does the same, so it is that stand-in
// (stubs/OEditor40, scenario file format there) under this name.

namespace ODesigner40
{
    /// <summary>
    /// The scenario editor of the Calberix brand.
    /// </summary>
    public class Edit : OEditor40.Edit
    {
    }
}
