using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// Runs stubs/SerialPair in a folder of its own: COM1 and COM2 there are the two ends of a
    /// cable. The test run loads the pty shim (see test.sh).
    /// </summary>
    public class SerialPairFixture : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "pair-" + Guid.NewGuid().ToString("N"));
        private readonly Process _pair;

        public SerialPairFixture()
        {
            string root = Path.GetDirectoryName(typeof(SerialPairFixture).Assembly.Location);
            while (!File.Exists(Path.Combine(root, "stubs/SerialPair/serialpair.sh")))
                root = Path.GetDirectoryName(root);
            _pair = Process.Start("bash", string.Format("\"{0}\" \"{1}\"", Path.Combine(root, "stubs/SerialPair/serialpair.sh"), Folder));
            while (!File.Exists(Port1) || !File.Exists(Port2))
                Thread.Sleep(50);
        }

        public string Port1
        {
            get { return Path.Combine(Folder, "COM1"); }
        }

        public string Port2
        {
            get { return Path.Combine(Folder, "COM2"); }
        }

        public void Dispose()
        {
            // TERM lets the script stop socat
            Process.Start("kill", _pair.Id.ToString()).WaitForExit();
            _pair.WaitForExit();
        }
    }

    [CollectionDefinition("Pelsario")]
    public class PelsarioCollection : ICollectionFixture<SerialPairFixture>
    {
    }
}
