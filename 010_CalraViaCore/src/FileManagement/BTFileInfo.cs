namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// A file that a module produced or that goes to the device.
    /// </summary>
    public class BTFileInfo
    {
    }
}
