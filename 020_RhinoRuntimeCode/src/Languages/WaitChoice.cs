using System.Collections.Generic;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// A specific implementation of a LanguageWaitState, used for making synchronous UI choices while waiting for Rhino to handle operations on the main thread.
  /// </summary>
  public class WaitChoice : LanguageWaitState<int>
  {
    /// <summary>
    /// Any options for choice if the wait is blocked on a UI element.
    /// </summary>
    public ICollection<string> Options { get; }

    public WaitChoice(LanguageWaitStateLock<int> stateLock, float progress, string message, ICollection<string> options, int defaultResult = 0)
      : base(stateLock, progress, message, defaultResult)
    {
      Options = options;
    }
  }
}
