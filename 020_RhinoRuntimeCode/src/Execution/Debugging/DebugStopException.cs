/*
 * The exception that marks a debug session being stopped, with a helper that finds it inside
 * wrapped exceptions.
 */
using System;

namespace Rhino.Runtime.Code.Execution.Debugging {
  public class DebugStopException : ExecuteException {

    public DebugStopException() : base("Debug Stopped") { }

    /// <summary>
    /// Searches depth first. An AggregateException has each inner exception searched in order, and
    /// the first hit wins; any other exception follows its single InnerException chain. For
    /// example, a stop wrapped in a TargetInvocationException inside an AggregateException is found
    /// after two recursive steps.
    /// </summary>
    public static bool TryFindIn(Exception exception, out DebugStopException debugStopException) {
      debugStopException = null;

      var stopException = exception as DebugStopException;
      if (stopException != null) {
        debugStopException = stopException;
        return true;
      }

      var aggregateException = exception as AggregateException;
      if (aggregateException != null) {
        foreach (var innerException in aggregateException.InnerExceptions) {
          if (TryFindIn(innerException, out DebugStopException innerDebugStopException)) {
            debugStopException = innerDebugStopException;
            return true;
          }
        }
      }
      else {
        if (exception.InnerException == null)
          return false;

        if (TryFindIn(exception.InnerException, out DebugStopException innerDebugStopException)) {
          debugStopException = innerDebugStopException;
          return true;
        }
      }

      return false;
    }
  }
}
