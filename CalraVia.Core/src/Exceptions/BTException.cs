using System;

namespace CalraVia.Core.Exceptions
{
    /// <summary>
    /// Error of the product's own modules; its message is shown to the user.
    /// </summary>
    public class BTException : Exception
    {
        private readonly int _code;

        public BTException()
        {
        }

        public BTException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Error known by its code (see GUIMasterCommon.ErrorCodes); the code is kept in Code and
        /// in the message, so the GUI can show or translate it.
        /// </summary>
        public BTException(int errorCode)
            : base(string.Format("Error code {0}", errorCode))
        {
            _code = errorCode;
        }

        /// <summary>
        /// Code given to the error-code constructor, 0 otherwise.
        /// </summary>
        public int Code
        {
            get { return _code; }
        }
    }
}
