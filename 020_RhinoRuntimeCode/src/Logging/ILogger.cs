/*
 * Logger with a settable level, the logged Text, a write method per level plus a level-taking
 * Write, a MessageLogged event, and purging, either outright or with a time span.
 */
using System;

namespace Rhino.Runtime.Code.Logging
{
    public interface ILogger
    {
        LogLevel Level { get; set; }

        string Text { get; }

        event LoggerEventHandler<LoggerWriteEventArgs> MessageLogged;

        void Critical(string message);
        void Error(string message);
        void Warn(string message);
        void Info(string message);
        void Debug(string message);
        void Trace(string message);
        void Write(LogLevel level, string message);

        void Purge();
        void Purge(TimeSpan timeSpan);
    }

    /// <summary>
    /// Event handler shape that passes the logger raising the event along with its arguments.
    /// </summary>
    public delegate void LoggerEventHandler<TEventArgs>(ILogger logger, TEventArgs args)
        where TEventArgs : EventArgs;
}
