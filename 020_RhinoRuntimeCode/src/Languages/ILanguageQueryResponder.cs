namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Answers the questions languages ask while they load, and hears their progress.
  /// </summary>
  public interface ILanguageQueryResponder : IProgressQueryResponder, ILanguageStatusChangedReporter
  {
  }
}
