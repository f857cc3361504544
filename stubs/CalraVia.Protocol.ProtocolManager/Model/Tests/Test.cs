// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// A test of a device on one parameter: the value written first (none: only read) and the
    /// value the read must give (none: the value written, or any value that can be read).
    /// </summary>
    public class Test
    {
        public string Id { get; set; }

        public string Description { get; set; }

        public string ParameterId { get; set; }

        public string WriteValue { get; set; }

        public string ExpectedValue { get; set; }
    }
}
