using System;

namespace Rhino.Runtime.Code.Logging
{
  /// <summary>
  /// A logger that holds a file or buffer to release when the program ends.
  /// </summary>
  public interface IDisposableLogger : ILogger, IDisposable
  {
  }
}
