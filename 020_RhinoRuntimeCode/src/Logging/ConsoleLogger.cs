/*
 * Writes log messages to the console and raises MessageLogged for each one that passes the level
 * filter, carrying both the raw message and the formatted line. Subclasses can change the line
 * layout by overriding FormatMessage.
 */
using System;

namespace Rhino.Runtime.Code.Logging {
  public class ConsoleLogger : ILogger {
    public string Text { get; } = String.Empty;
    public LogLevel Level { get; set; } = LogLevel.Critical;

    public event LoggerEventHandler<LoggerWriteEventArgs> MessageLogged;

    public void Critical(string message) { this.Write(LogLevel.Critical, message); }
    public void Error(string message) { this.Write(LogLevel.Error, message); }
    public void Warn(string message) { this.Write(LogLevel.Warn, message); }
    public void Info(string message) { this.Write(LogLevel.Info, message); }
    public void Debug(string message) { this.Write(LogLevel.Debug, message); }
    public void Trace(string message) { this.Write(LogLevel.Trace, message); }
    public void Write(LogLevel level, string message) {
      // A message is written only when its level compares at or above Level, which starts at
      // Critical.
      if (level >= Level) {
        // The time is read once, so the printed line and the event arguments carry the same UTC
        // timestamp.
        var now = DateTime.UtcNow;
        var formattedMessage = FormatMessage(level, now, message);
        Console.WriteLine(formattedMessage);
        MessageLogged?.Invoke(this, new LoggerWriteEventArgs(now, level, message, formattedMessage));
      }
    }
    public void Purge() {
      Console.Clear();
    }
    public void Purge(TimeSpan timeSpan) {
      Console.Clear();
    }
    protected virtual string FormatMessage(LogLevel level, DateTime timestamp, string message) {
      // For example, an Error message "x" becomes "Error <timestamp> [rhinocode] x"; the timestamp
      // uses DateTime's default, culture-dependent text.
      return $"{level} {timestamp} [rhinocode] {message}";
    }
  }
}
