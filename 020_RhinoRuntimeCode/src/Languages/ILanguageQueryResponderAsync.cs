namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Answers the questions languages ask while they load without blocking, and hears their
  /// progress.
  /// </summary>
  public interface ILanguageQueryResponderAsync : IProgressQueryResponderAsync, ILanguageStatusChangedReporter
  {
  }
}
