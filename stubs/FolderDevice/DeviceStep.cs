// Stand-in for a device of the main program (see Device.cs): one operation of the protocol
// libraries' dialog, as the device runs it.
using System;

namespace FolderDevice
{
    /// <summary>
    /// An operation the dialog lists and runs: its name and what it does on the device (the text
    /// returned is its result; an exception is its failure).
    /// </summary>
    public class DeviceStep
    {
        public DeviceStep(string name, Func<string> run)
        {
            Name = name;
            Run = run;
        }

        public string Name { get; private set; }

        public Func<string> Run { get; private set; }
    }
}
