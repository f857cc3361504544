using System.Collections.Generic;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.SessionManager
{
    /// <summary>
    /// A scripted exchange: frames to send and frames to wait for, in order.
    /// </summary>
    public class Session
    {
        public Session()
        {
            CommandsQueue = new Queue<SessionItem>();
        }

        public Queue<SessionItem> CommandsQueue { get; private set; }

        /// <summary>Frames longer than this are sent split (0: never split).</summary>
        public int MaxMsgLenght { get; set; }

        /// <summary>How many times a frame with no acknowledgement is sent again.</summary>
        public int NumOfRetry { get; set; }

        /// <summary>How long to wait for each expected frame, in ms.</summary>
        public int Timeout { get; set; }
    }

    /// <summary>
    /// One step of a session.
    /// </summary>
    public class SessionItem
    {
        public enum DirectionType
        {
            Sending,
            Receiving
        }

        public IMessage Message { get; set; }

        public DirectionType Direction { get; set; }

        /// <summary>How many times the frame of this step was sent again.</summary>
        public int RetryCount { get; set; }

        /// <summary>True once the step's frame was acknowledged or the expected frame came.</summary>
        public bool ResultReceived { get; set; }
    }
}
