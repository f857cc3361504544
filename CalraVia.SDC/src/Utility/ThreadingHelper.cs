using CalraVia.Core.Logging;

namespace CalraVia.SDC.Utility
{
    /// <summary>
    /// Helper of a component's background work; Reset is called each time the component is set up
    /// again.
    /// </summary>
    internal class ThreadingHelper
    {
        internal Logger MyLogger { get; set; }

        /// <summary>
        /// Starts over, writing the fact to the log when one is set.
        /// </summary>
        internal void Reset()
        {
            if (MyLogger != null)
            {
                MyLogger.Log("[ThreadingHelper][Reset]");
            }
        }
    }
}
