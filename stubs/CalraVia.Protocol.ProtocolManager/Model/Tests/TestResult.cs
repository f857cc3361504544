// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// The outcome of a test: passed or failed, and what the device answered.
    /// </summary>
    public class TestResult
    {
        public TestResult(bool passed, string detail)
        {
            Passed = passed;
            Detail = detail;
        }

        public bool Passed { get; private set; }

        public string Detail { get; private set; }
    }
}
