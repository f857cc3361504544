using System;
using System.IO;
using System.Reflection;

namespace CalraVia.Core.Logging
{
    /// <summary>
    /// Session log file: one timestamped line per message, in the file &lt;folder&gt;\&lt;software&gt;.log.
    /// The level goes from 0 (nothing is written) to 9 (everything is written): exceptions are
    /// written from level 1 on, plain messages from level MESSAGE_LEVEL on.
    /// </summary>
    public class Logger
    {
        public const int EXCEPTION_LEVEL = 1;
        public const int MESSAGE_LEVEL = 5;

        private readonly object _lock = new object();
        private string _fileName;
        private int _level;

        /// <summary>
        /// Logger with the defaults: the temporary folder, the name of the program, level 0.
        /// </summary>
        public Logger()
            : this(Path.GetTempPath(), DefaultName(), 0)
        {
        }

        public Logger(string logFolder, string swName, int level)
        {
            _level = level;
            SetLogFileParams(swName, logFolder);
        }

        /// <summary>
        /// Sends the next lines to &lt;path&gt;\&lt;productName&gt;.log and starts a session there.
        /// </summary>
        public void SetLogFileParams(string productName, string path)
        {
            lock (_lock)
            {
                Directory.CreateDirectory(path);
                _fileName = Path.Combine(path, productName + ".log");
            }
            Write(EXCEPTION_LEVEL, "New log session started...");
        }

        public void LogException(string location, Exception ex)
        {
            Write(EXCEPTION_LEVEL, location + " " + ex);
        }

        public void Log(string data)
        {
            Write(MESSAGE_LEVEL, data);
        }

        public void Log(string format, object arg)
        {
            Write(MESSAGE_LEVEL, string.Format(format, arg));
        }

        public void Log(string format, object[] args)
        {
            Write(MESSAGE_LEVEL, string.Format(format, args));
        }

        public int GetLevel()
        {
            return _level;
        }

        public void SetLevel(int level)
        {
            _level = level;
        }

        private void Write(int messageLevel, string text)
        {
            if (_level < messageLevel)
                return;

            lock (_lock)
            {
                File.AppendAllText(_fileName, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + text + Environment.NewLine);
            }
        }

        private static string DefaultName()
        {
            Assembly entry = Assembly.GetEntryAssembly();
            return entry != null ? entry.GetName().Name : "CalraVia";
        }
    }
}
