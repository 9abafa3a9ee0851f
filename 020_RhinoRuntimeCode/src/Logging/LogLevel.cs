namespace Rhino.Runtime.Code.Logging
{
    /// <summary>
    /// The enum for all the platform log levels.
    /// </summary>
    public enum LogLevel
    {
        /// <summary>
        /// Order matters: values rise with severity, so level comparisons rely on this order.
        /// </summary>
        Trace,
        Debug,
        Info,
        Warn,
        Error,
        Critical,
    }
}
