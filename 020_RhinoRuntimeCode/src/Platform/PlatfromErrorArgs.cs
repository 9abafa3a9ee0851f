/*
 * Carries an error's identifier, its source category (event handler or display) and the thrown
 * exception as event data.
 */
using System;

namespace Rhino.Runtime.Code.Platform;

public enum PlatfromErrorSource
{
    EventHandler,
    Display
}

public sealed class PlatfromErrorArgs : EventArgs
{
    public string Id { get; }
    public PlatfromErrorSource Source { get; }
    public Exception Exception { get; }

    /// <summary>
    /// Stores each argument as given, without null checks.
    /// </summary>
    public PlatfromErrorArgs(
        string id,
        PlatfromErrorSource source,
        Exception exception)
    {
        Id = id;
        Source = source;
        Exception = exception;
    }
}
