namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// A wait state that holds a language's setup until a yes or no answer comes.
  /// </summary>
  public class WaitYesNo : LanguageWaitState<bool>
  {
    public WaitYesNo(LanguageWaitStateLock<bool> stateLock, float progress, string message, bool defaultResult = false)
      : base(stateLock, progress, message, defaultResult)
    {
    }
  }
}
