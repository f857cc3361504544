using System;
using CalraVia.Core.Logging;


namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Encapsulates the logging system
    /// </summary>
    public class LogManager
    {
        /// <summary>
        /// Starts the log file (e.g. the first line will be "New log session started...")
        /// </summary>
        public static void CreateLogFile()
        {
            // Creates a logger with the Logger defaults instead of the log folder path.
            _myLogger = new Logger();
        }

        /// <summary>
        /// Makes the session log file
        /// </summary>
        /// <param name="level">The initial debug level</param>
        /// <param name="swName">Name of the application</param>
        public static void CreateLogFile(int level, string swName)
        {
            // Asking for the log folder triggers the folder set-up, so Brand and the software name
            // must already be set. This call or the parameterless one must run before any other
            // method here, because they all use _myLogger.
            _myLogger = new Logger(AppFolderManager.GetFolder(FolderTypes.LogFolder), swName, level);
        }

        /// <summary>
        /// Set the name and the path of the log file
        /// </summary>
        /// <param name="productName">Name of the application</param>
        /// <param name="path">Path where the file will be stored</param>
        public static void SetLogFileParams(string productName, string path)
        {
            // Changes the target of a logger that already exists; it does not create one.
            _myLogger.SetLogFileParams(productName, path);
        }
        
        /// <summary>
        /// Logs an exception
        /// </summary>
        /// <param name="ex">The exception to be logged</param>
        /// <param name="location">Indication where the exception occurred</param>
        public static void LogException(Exception ex, string location)
        {
            // The arguments are passed to the logger in reverse order: location first, then the
            // exception.
            _myLogger.LogException(location, ex);
        }
        
        /// <summary>
        /// Logs a simple message
        /// Be careful: the characters starting with '{' are considered as tags. 
        /// To log the whole messages as it is set debuglevel to 0 and use the SetMsgWholeOutput method
        /// </summary>
        /// <param name="data">The message to be logged</param>
        public static void Log(string data)
        {
           _myLogger.Log(data);
        }
        
        /// <summary>
        /// It prepends a timestamp and appends a newline at the end of the message
        /// </summary>
        /// <param name="data">The string to be sent with formatting items</param>
        /// <param name="arg">The object to be formatted</param>
        public static void Log(string data,object arg)
        {
            _myLogger.Log(data, arg);
        }
        
        /// <summary>
        /// It prepends a timestamp and appends a newline at the end of the message
        /// </summary>
        /// <param name="data">The string to be sent with formatting items</param>
        /// <param name="arg1">The first object to be formatted</param>
        /// <param name="arg2">The second object to be formatted</param>
        public static void Log(string data, object arg1, object arg2)
        {
            // Packs both arguments into one array for the array overload of Logger.Log.
            _myLogger.Log(data, new object[] { arg1, arg2 });
        }

        /// <summary>
        /// It prepends a timestamp and appends a newline at the end of the message
        /// </summary>
        /// <param name="data">The string to be sent with formatting items</param>
        /// <param name="args">An array of objects to be formatted</param>
        public static void Log(string data, object[] args)
        {
            _myLogger.Log(data, args);
        }

        /// <summary>
        /// Get the current log level (0 silent, 9 log everything)
        /// </summary>
        /// <returns>The level as integer value</returns>
        public static int GetLogLevel()
        {
            return _myLogger.GetLevel();
        }

        /// <summary>
        /// Set the current log level (0 silent, 9 log everything)
        /// </summary>
        /// <param name="level">The level as integer value</param>
        public static void SetLogLevel(int level)
        {
            _myLogger.SetLevel(level);
        }
        
        /// <summary>
        /// Shared by the whole process; a set through MyLogger replaces the logger used by every
        /// static method here.
        /// </summary>
        private static Logger _myLogger;
        public static Logger MyLogger
        {
            get { return _myLogger; }
            set { _myLogger = value; }
        }
    }
}
