namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// A search with the text that replaces what it finds.
  /// </summary>
  public interface ITextSearchReplaceCriteria : ITextSearchCriteria
  {
    string ReplaceTerm { get; }
    bool CanReplace { get; }
  }
}
