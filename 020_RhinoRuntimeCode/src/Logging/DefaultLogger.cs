/*
 * Logger that appends UTF-8 lines to a per-process file named "rhinocode_" plus the process id. It
 * also raises MessageLogged for each message it writes. Text reads the whole file back through the
 * same stream. An unhandled-exception handler logs the fatal error and rewrites the file once.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code.Logging
{
    public sealed class DefaultLogger : ILogger
    {
        private readonly FileStream _logStream;
        private readonly string _logfile;

        public LogLevel Level { get; set; } = LogLevel.Info;

        public DefaultLogger(string logsdir)
        {
            if (!Directory.Exists(logsdir))
                Directory.CreateDirectory(logsdir);

            _logfile = Path.Combine(logsdir, $"rhinocode_{Process.GetCurrentProcess().Id}");
            // OpenOrCreate opens at position 0, so a leftover file with the same name is
            // overwritten from its start.
            _logStream = new FileStream(_logfile, FileMode.OpenOrCreate);
            AppDomain.CurrentDomain.UnhandledException += DumpLogs;
        }

        public string Text => ReadBuffer();

        public void Write(LogLevel level, string message)
        {
            // Messages pass when their level compares at or above Level, and blank messages are
            // dropped.
            if (level >= Level && !string.IsNullOrWhiteSpace(message))
            {
                var date = DateTime.UtcNow;
                var formattedMessage = $"{level} {date} [RhinoCode] {message}";
                var singleLineMessage = formattedMessage;
                var messageData = Encoding.UTF8.GetBytes($"{singleLineMessage}{Environment.NewLine}");
                _logStream.Write(messageData, 0, messageData.Length);

                // Subscribers get the raw message as well as the formatted line.
                MessageLogged?.Invoke(this, new(date, level, message, formattedMessage));
            }
        }

        public void Critical(string message) => Write(LogLevel.Critical, message);
        public void Error(string message) => Write(LogLevel.Error, message);
        public void Warn(string message) => Write(LogLevel.Warn, message);
        public void Info(string message) => Write(LogLevel.Info, message);
        public void Debug(string message) => Write(LogLevel.Debug, message);
        public void Trace(string message) => Write(LogLevel.Trace, message);

        public event LoggerEventHandler<LoggerWriteEventArgs> MessageLogged;

        public void Diag(Diagnostic diag)
        {
            string diagStr;
            if (diag.HasReference)
                diagStr = $"[{diag.Id}] {diag.Message} @ {diag.Reference.ToString()}";
            else
                diagStr = "[" + diag.Id + "] " + diag.Message;

            if (diag.HasException)
                diagStr += "\n" + diag.Exception.Message + "\n" + diag.Exception.StackTrace;

            // Severities other than error, warning and info are not logged.
            switch (diag.Severity)
            {
                case DiagnosticSeverity.Error:
                    Error(diagStr);
                    return;
                case DiagnosticSeverity.Warning:
                    Warn(diagStr);
                    return;
                case DiagnosticSeverity.Info:
                    Info(diagStr);
                    return;
            }
        }

        private string ReadBuffer()
        {
            // Flushing first makes sure the read sees every write, and saving the position lets
            // later writes append.
            _logStream.Flush();
            var pos = _logStream.Position;
            _logStream.Seek(0, SeekOrigin.Begin);

            string text;
            // leaveOpen is true, so disposing the reader does not close the log stream.
            using (var strm = new StreamReader(_logStream, Encoding.UTF8, true, 1024, true))
                text = strm.ReadToEnd();

            _logStream.Seek(pos, SeekOrigin.Begin);

            return text;
        }

        private void DumpLogs(object sender, UnhandledExceptionEventArgs e)
        {
            // Unsubscribing first means the handler runs at most once.
            AppDomain.CurrentDomain.UnhandledException -= DumpLogs;
            try
            {
                if (e.ExceptionObject is Exception exc)
                    Error($"Fatal unhandled exception: {exc}");
                else
                    Error($".net stack trace:\n{Environment.StackTrace}.log");

                // Any failure here is swallowed, so the handler itself never throws.
                File.WriteAllText(_logfile, Text);
            }
            catch { }
        }
    }
}
