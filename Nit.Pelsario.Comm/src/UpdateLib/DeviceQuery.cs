using System;
using System.Collections.Concurrent;
using Nit.Pelsario.Comm.Command;
using CommCore = Nit.Pelsario.Comm.Core.Core;

namespace Nit.Pelsario.UpdateLib
{
    /// <summary>
    /// Asks the device through the Core and waits for the answer of the asked kind.
    /// </summary>
    internal class DeviceQuery : IDisposable
    {
        private readonly CommCore _core;
        private readonly BlockingCollection<object> _received = new BlockingCollection<object>();

        public DeviceQuery(CommCore core)
        {
            _core = core;
            _core.OnDataReceived += _received.Add;
        }

        /// <summary>
        /// Sends the ask and answers the first frame of type T within the timeout, or null.
        /// </summary>
        public T Ask<T>(IMessage ask, int timeout) where T : Message
        {
            _core.SendMessage(ask);
            DateTime end = DateTime.Now.AddMilliseconds(timeout);
            object msg;
            while (_received.TryTake(out msg, Math.Max((int)(end - DateTime.Now).TotalMilliseconds, 0)))
            {
                if (msg is T)
                    return (T)msg;
            }
            return null;
        }

        public void Dispose()
        {
            _core.OnDataReceived -= _received.Add;
        }
    }
}
