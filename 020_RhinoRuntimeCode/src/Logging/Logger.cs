/*
 * Writes leveled log lines as UTF-8 to one file per process in a logs directory, serves the
 * accumulated text back, and raises MessageLogged for each line written. Write and ReadBuffer are
 * synchronized on the instance, so writers and readers of the shared stream do not interleave. If
 * the file cannot be opened, _isReady stays false and every write and read does nothing. On an
 * unhandled exception, the logger logs the exception and rewrites the file with its full text.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;

using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Logging
{
    public sealed class Logger : IDisposableLogger
    {
        #region privates

        /// <summary>
        /// The default age passed to PurgeFiles by the parameterless Purge: seven days.
        /// </summary>
        private static readonly TimeSpan s_purgeAnyBefore = TimeSpan.FromDays(7.0);

        private readonly FileStream _logStream;
        private readonly string     _logfile;
        private readonly string     _logsPath;
        private readonly bool       _isReady;

        #endregion

        #region API

        public LogLevel Level { get; set; } = LogLevel.Info;

        public Logger(string logsdir)
        {
            _logsPath = logsdir;

            if (!Directory.Exists(logsdir))
                Directory.CreateDirectory(logsdir);

            // The file name carries the process id, so separate processes get separate files.
            // FileMode.Create truncates any leftover file with the same id.
            _logfile = Path.Combine(logsdir, $"rhinocode_{Process.GetCurrentProcess().Id}");

            try
            {
                _logStream = new FileStream(_logfile, FileMode.Create);
                _isReady   = true;
            }
            catch { }

            AppDomain.CurrentDomain.UnhandledException += DumpLogs;
        }

        public event LoggerEventHandler<LoggerWriteEventArgs> MessageLogged;

        public string Text => ReadBuffer();

        /// <summary>
        /// Drops messages below Level and those that are blank or whitespace-only. The timestamp is
        /// UTC, and the event carries both the raw message and the formatted line. The event is
        /// raised while the lock is still held.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public void Write(LogLevel level, string message)
        {
            if (!_isReady)
                return;

            if (level >= Level && !string.IsNullOrWhiteSpace(message))
            {
                var time      = DateTime.UtcNow;
                var formatted = $"{level} {time} [RhinoCode] {message}";

                var bytes = Encoding.UTF8.GetBytes(formatted + Environment.NewLine);
                _logStream.Write(bytes, 0, bytes.Length);

                MessageLogged?.Invoke(this, new LoggerWriteEventArgs(time, level, message, formatted));
            }
        }

        public void Critical(string message) => Write(LogLevel.Critical, message);
        public void Error(string    message) => Write(LogLevel.Error, message);
        public void Warn(string     message) => Write(LogLevel.Warn, message);
        public void Info(string     message) => Write(LogLevel.Info, message);
        public void Debug(string    message) => Write(LogLevel.Debug, message);
        public void Trace(string    message) => Write(LogLevel.Trace, message);

        public void Purge() => _logsPath.PurgeFiles(s_purgeAnyBefore);
        public void Purge(TimeSpan before) => _logsPath.PurgeFiles(before);


        /// <summary>
        /// Flushes the stream, reads the whole file from the start, then seeks back to the saved
        /// position so later writes keep appending. The reader is told to leave the stream open.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private string ReadBuffer()
        {
            if (!_isReady)
                return string.Empty;

            _logStream.Flush();
            var position = _logStream.Position;
            _logStream.Seek(0, SeekOrigin.Begin);
            using (var reader = new StreamReader(_logStream, Encoding.UTF8, true, 1024, true))
            {
                var text = reader.ReadToEnd();
                _logStream.Seek(position, SeekOrigin.Begin);
                return text;
            }
        }

        /// <summary>
        /// Unsubscribes first, so this handler runs at most once per logger. Any failure while
        /// logging or rewriting the file is swallowed.
        /// </summary>
        private void DumpLogs(object sender, UnhandledExceptionEventArgs e)
        {
            AppDomain.CurrentDomain.UnhandledException -= DumpLogs;

            try
            {
                if (e.ExceptionObject is Exception ex)
                    Error($"Fatal unhandled exception: {ex}");

                else
                    Error(".net stack trace:\n" + Environment.StackTrace + ".log");

                File.WriteAllText(_logfile, Text);
            }
            catch { }
        }


        public void Dispose()
        {
            _logStream?.Dispose();
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
