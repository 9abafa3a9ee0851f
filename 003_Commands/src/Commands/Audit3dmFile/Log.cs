/*
 * Formats one log line into a StringBuilder, with an HH:mm:ss timestamp, an optional sender prefix
 * and the caller's composite format string expanded with args.
 */
using System;
using System.Linq;

using System.Text;

namespace Commands.Commands.Audit3dmFile
{
    public static class Log
    {
        public static void Write(object sender, string message, params object[] args)
        {
            // Build a log message
            var logMessage = new StringBuilder();
            logMessage.AppendFormat("[{0:HH:mm:ss}] ", DateTime.Now);
            if (sender != null)
                logMessage.AppendFormat("Sender: {0}, ", sender);

            logMessage.AppendFormat(message, args);
            logMessage.Append("\n");
        }
    }
}
