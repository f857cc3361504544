namespace Nit.Pelsario.Comm.Core
{
    /// <summary>
    /// The one Core of the process.
    /// </summary>
    public static class CoreFactory
    {
        private static readonly object _lock = new object();
        private static Core _instance;

        /// <summary>
        /// The Core, made at the first call.
        /// </summary>
        public static Core GetCore()
        {
            lock (_lock)
            {
                return _instance ?? (_instance = new Core());
            }
        }
    }

    /// <summary>
    /// Who sends a frame type.
    /// </summary>
    public class Command
    {
        public enum ProtocolType : byte
        {
            /// <summary>The host's commands (Execute).</summary>
            MOBILE_ACK = 125,
            /// <summary>The host's requests (Ask).</summary>
            MOBILE = 126,
            /// <summary>The device's answers (Resp).</summary>
            SERVER = 127
        }
    }
}
