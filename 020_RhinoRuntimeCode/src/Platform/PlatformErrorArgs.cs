/*
 * Event data for a platform error: an identifier, the error's source and its exception, all fixed
 * at construction.
 */
using System;

namespace Rhino.Runtime.Code.Platform {
  public sealed class PlatformErrorArgs : EventArgs {
    public string Id { get; }
    public PlatformErrorSource Source { get; }
    public Exception Exception { get; }

    public PlatformErrorArgs(string id, PlatformErrorSource source, Exception exception) {
      Id = id;
      Source = source;
      Exception = exception;
    }
  }
}
