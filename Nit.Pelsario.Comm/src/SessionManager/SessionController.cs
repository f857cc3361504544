/*
 * Runs a session on a worker thread while the Core reports frames and errors from its own side.
 * The Core's received frames and errors are pushed into a blocking inbox, and Send and Expect take
 * from it until a per-step deadline passes. _error is written by the Core's error callback and
 * read by the session thread. The Core's retry count is replaced for the session's length and
 * restored at its end.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using System.Xml;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using CommCore = Nit.Pelsario.Comm.Core.Core;
using CoreFactory = Nit.Pelsario.Comm.Core.CoreFactory;

namespace Nit.Pelsario.Comm.SessionManager
{
    /// <summary>
    /// Runs sessions through the Core. A session is the configuration file's element
    /// &lt;session maxMsgLenght="0" numOfRetry="0" timeout="5000"&gt; with one
    /// &lt;item direction="Sending|Receiving" command="NAME" pd="..." info="..."/&gt; per step
    /// (NAME a compiled or soft command, pd and info in hex replacing its fields). A Sending step
    /// is sent and, unless it is an ACK or NACK, waits for its acknowledgement; a Receiving step
    /// waits for a frame of that command. The first step that fails ends the session with
    /// OnSessionError; a session that runs to its end raises OnSessionResult.
    /// </summary>
    public class SessionController
    {
        public delegate void OnSessionErrorEventHandler(CommCore.Error error);
        public delegate void OnSessionResultEventHandler(Session session);

        public event OnSessionErrorEventHandler OnSessionError;
        public event OnSessionResultEventHandler OnSessionResult;

        /// <summary>
        /// Replaced at each Run, so frames left from an earlier session are not read by a later
        /// one; a null entry only wakes a waiting step.
        /// </summary>
        private BlockingCollection<Message> _inbox = new BlockingCollection<Message>();
        private CommCore.Error _error;
        /// <summary>
        /// Read by Execute on the caller's thread and cleared by the session thread in Run's
        /// finally block.
        /// </summary>
        private volatile bool _inExecution;

        public bool SessionInExecution
        {
            get { return _inExecution; }
        }

        /// <summary>The step being run.</summary>
        public SessionItem CurrentCommand { get; private set; }

        public Session CreateSessionFromXml(string xml)
        {
            // With no resolver, nothing outside the given text is fetched while the XML loads.
            XmlDocument doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(xml);
            // The first session element found anywhere in the document is used; any later one is
            // ignored.
            XmlElement element = (XmlElement)doc.SelectSingleNode("//session");
            if (element == null)
                throw new ArgumentException("The configuration has no session.");

            Session session = new Session
            {
                MaxMsgLenght = Number(element, "maxMsgLenght", 0),
                NumOfRetry = Number(element, "numOfRetry", 0),
                Timeout = Number(element, "timeout", 5000)
            };
            foreach (XmlElement item in element.SelectNodes("item"))
            {
                string name = item.GetAttribute("command");
                // A compiled command wins over a soft command of the same name; the soft list may
                // be null and is then skipped.
                IMessage prototype = CommandController.CommandsList.ContainsKey(name) ? CommandController.CommandsList[name] :
                    CommandController.CommandsListSoft != null && CommandController.CommandsListSoft.ContainsKey(name) ? CommandController.CommandsListSoft[name] : null;
                if (prototype == null)
                    throw new ArgumentException("Unknown command in the session: " + name);

                Message message = (Message)prototype.Clone();
                if (item.HasAttribute("pd"))
                    message.FieldPD = MessageSoft.Hex(item.GetAttribute("pd"));
                if (item.HasAttribute("info"))
                    message.FieldINFO = MessageSoft.Hex(item.GetAttribute("info"));
                // The direction is matched ignoring case; a missing or unknown value makes
                // Enum.Parse throw, so the whole session fails to load.
                session.CommandsQueue.Enqueue(new SessionItem
                {
                    Message = message,
                    Direction = (SessionItem.DirectionType)Enum.Parse(typeof(SessionItem.DirectionType), item.GetAttribute("direction"), true)
                });
            }
            return session;
        }

        /// <summary>
        /// Starts the session on its own thread; false when one is already running.
        /// </summary>
        public bool Execute(Session session)
        {
            if (_inExecution)
                return false;

            _inExecution = true;
            new Thread(() => Run(session)) { IsBackground = true, Name = "Pelsario session" }.Start();
            return true;
        }

        private void Run(Session session)
        {
            CommCore core = CoreFactory.GetCore();
            _inbox = new BlockingCollection<Message>();
            core.OnDataReceived += Core_OnDataReceived;
            core.OnError += Core_OnError;
            // The session's retry count (negatives become 0) stands in for the Core's own until
            // the finally block puts it back.
            int retries = core.SendRetryCount;
            core.SendRetryCount = Math.Max(session.NumOfRetry, 0);
            CommCore.Error error = CommCore.Error.None;
            try
            {
                // Steps are enumerated, not dequeued, so the session handed to OnSessionResult
                // still holds every step with its ResultReceived flag.
                foreach (SessionItem item in session.CommandsQueue)
                {
                    CurrentCommand = item;
                    error = item.Direction == SessionItem.DirectionType.Sending ? Send(core, session, item) : Expect(session, item);
                    if (error != CommCore.Error.None)
                        break;
                }
            }
            finally
            {
                core.OnDataReceived -= Core_OnDataReceived;
                core.OnError -= Core_OnError;
                core.SendRetryCount = retries;
                // Cleared before either event is raised, so a handler may start the next session.
                _inExecution = false;
            }

            if (error != CommCore.Error.None)
            {
                if (OnSessionError != null)
                    OnSessionError(error);
            }
            else if (OnSessionResult != null)
                OnSessionResult(session);
        }

        private CommCore.Error Send(CommCore core, Session session, SessionItem item)
        {
            Message message = (Message)item.Message;
            // Reset before sending, so an error left from an earlier step does not fail this one.
            _error = CommCore.Error.None;
            if (session.MaxMsgLenght > 0)
                core.SendBlockedMessage(message, session.MaxMsgLenght);
            else
                core.SendMessage(message);
            // An ACK or NACK that is sent gets no acknowledgement of its own, so the step ends
            // here.
            if (CommCore.IsAcknowledgement(message))
            {
                item.ResultReceived = true;
                return _error;
            }

            // the acknowledgement of the frame (or of its last block)
            DateTime end = DateTime.Now.AddMilliseconds(session.Timeout * (session.NumOfRetry + 1));
            // The wait covers all retries: a timeout of 5000 with NumOfRetry 2 gives 5000 × 3 =
            // 15000 ms; frames that are not acknowledgements are dropped meanwhile.
            while (DateTime.Now < end && _error == CommCore.Error.None)
            {
                Message received = Next(end);
                if (received != null && CommCore.IsAcknowledgement(received))
                {
                    // An Ack passes; any other acknowledgement passes only when its first FC byte
                    // is 1, otherwise the step fails as NotAcknowledged.
                    item.ResultReceived = received is Ack || received.FieldFC[0] == 1;
                    return item.ResultReceived ? CommCore.Error.None : CommCore.Error.NotAcknowledged;
                }
            }
            // An error reported by the Core takes precedence over the timeout.
            return _error != CommCore.Error.None ? _error : CommCore.Error.SessionTimeout;
        }

        private CommCore.Error Expect(Session session, SessionItem item)
        {
            DateTime end = DateTime.Now.AddMilliseconds(session.Timeout);
            while (DateTime.Now < end)
            {
                Message received = Next(end);
                // Checked after every take, including the null that Core_OnError adds to wake this
                // wait.
                if (_error != CommCore.Error.None)
                    return _error;
                if (received == null || CommCore.IsAcknowledgement(received))
                    continue;
                // Frames are matched by their text form; the first non-acknowledgement frame that
                // differs ends the session.
                if (received.ToString() != item.Message.ToString())
                    return CommCore.Error.UnexpectedMessage;

                // The received frame replaces the template, so the result carries what the device
                // actually sent.
                item.Message = received;
                item.ResultReceived = true;
                return CommCore.Error.None;
            }
            return CommCore.Error.SessionTimeout;
        }

        private Message Next(DateTime end)
        {
            Message received;
            TimeSpan wait = end - DateTime.Now;
            // When the deadline has already passed, null comes back without blocking.
            return wait > TimeSpan.Zero && _inbox.TryTake(out received, wait) ? received : null;
        }

        private void Core_OnDataReceived(object msg)
        {
            // Runs on the Core's side, while the session thread may be waiting in TryTake.
            _inbox.Add((Message)msg);
        }

        private void Core_OnError(CommCore.Error error)
        {
            _error = error;
            _inbox.Add(null);
        }

        private static int Number(XmlElement element, string attribute, int missing)
        {
            // A missing attribute takes the default; a non-numeric value throws FormatException
            // from int.Parse.
            return element.HasAttribute(attribute) ? int.Parse(element.GetAttribute(attribute)) : missing;
        }
    }
}
