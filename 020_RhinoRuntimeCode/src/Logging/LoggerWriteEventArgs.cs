/*
 * Immutable data for one logged message: when it was logged, at what level, the raw text and the
 * formatted line.
 */
using System;

using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Logging
{
    public sealed class LoggerWriteEventArgs : EventArgs
    {
        #region API

        public DateTime TimeStamp { get; }

        public LogLevel Level { get; }

        public string Message { get; }

        public string FormattedMessage { get; }

        /// <summary>
        /// Stamps the current UTC time. Logger instead passes the time it already used in the
        /// formatted line.
        /// </summary>
        public LoggerWriteEventArgs(LogLevel level, string message, string formattedMessage)
          : this(DateTime.UtcNow, level, message, formattedMessage) { }

        public LoggerWriteEventArgs(DateTime timestamp, LogLevel level, string message, string formattedMessage)
        {
            TimeStamp = timestamp;
            Level = level;
            Message = message;
            FormattedMessage = formattedMessage;
        }


        #endregion
    }
}
