// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// The tests a device can run (handed to the test dialog of the main window).
    /// </summary>
    public class Tests
    {
    }
}
