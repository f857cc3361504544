using System.Linq;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.CommandManager
{
    /// <summary>
    /// Where the Core stands with the frame it sent last: waiting for its acknowledgement or not,
    /// and whether the user asked to send it again.
    /// </summary>
    public class CommandStatus
    {
        private readonly object _lock = new object();
        private Message _pending;

        /// <summary>
        /// True while the last frame sent, of one of these types, has had no ACK or NACK.
        /// </summary>
        public bool IsInAck(Message.Type[] types)
        {
            lock (_lock)
            {
                return _pending != null && types.Contains((Message.Type)_pending.FieldFT);
            }
        }

        /// <summary>
        /// Set to have the Core send the waiting frame again, up to RetryCounter times.
        /// </summary>
        public bool ShouldRetransmit { get; set; }

        public int RetryCounter { get; set; }

        internal Message Pending
        {
            get { lock (_lock) { return _pending; } }
            set { lock (_lock) { _pending = value; } }
        }

        /// <summary>
        /// Ends the wait for this frame's acknowledgement, unless another frame went out since.
        /// </summary>
        internal void Acknowledged(Message msg)
        {
            lock (_lock)
            {
                if (_pending == msg)
                    _pending = null;
            }
        }
    }
}
