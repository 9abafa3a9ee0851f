namespace Rhino.Runtime.Code;

/// <summary>
/// Represents the result of a search filtering a collection of codes.
/// </summary>
/// <remarks>Paths are not included in the search query.</remarks>
public class SearchCriteriaLibraryFilter : ILibraryFilter, IEquatable<ILibraryFilter>, IEquatable<SearchCriteriaLibraryFilter>
{
  /// <summary>
  /// Gets an instance of a Any-based text search criteria.
  /// </summary>
  public static SearchCriteriaLibraryFilter Any { get; } = new StorageEntryAnyFilter();

  /// <summary>
  /// Initializes a filter instance that uses the any-match text search criteria.
  /// </summary>
  protected SearchCriteriaLibraryFilter() { }

  /// <summary>
  /// Initializes a filter instance from a previously compose test search criteria instance.
  /// </summary>
  /// <param name="criteria"></param>
  public SearchCriteriaLibraryFilter(Text.TextSearchCriteria criteria) : base()
  {
    if (criteria is null)
      throw new ArgumentNullException(nameof(criteria));
    m_criteria = criteria;
  }

  /// <summary>
  /// The text search criteria.
  /// </summary>
  protected Text.TextSearchCriteria m_criteria = Text.TextSearchCriteria.Any;

  /// <summary>
  /// Should paths be excluded from the search?
  /// </summary>
  protected bool m_skipPaths = true;

  /// <summary>
  /// Returns true when a library path instance's title shares a common substring with the search criteria.
  /// </summary>
  /// <param name="path">A library path instance to compare.</param>
  public virtual bool Matches(ILibraryPath path)
  {
    // Shortcut for not doing anything
    if (!m_criteria.HasSearchTerm)
      return true;
    // With a search term, paths never match while m_skipPaths is true, which is its default; with
    // no term, everything matches.
    return !m_skipPaths && m_criteria.GetMatches(path.Uri.ToString()).Any();
  }

  /// <summary>
  /// Returns true when an entry instance's title shares a common substring with the search criteria.
  /// </summary>
  /// <param name="code">A code instance to compare.</param>
  public virtual bool Matches(ICode code)
  {
    // Shortcut for not doing anything
    if (!m_criteria.HasSearchTerm)
      return true;
    // Only the code title is searched, not its uri or content.
    return m_criteria.GetMatches(code.Title).Any();
  }

  /// <summary>
  /// Returns true if the other query is a text search criteria instance equal to the internal one.
  /// </summary>
  /// <param name="other"></param>
  /// <returns></returns>
  public virtual bool Equals(SearchCriteriaLibraryFilter? other)
  {
    if (other is null)
      return false;
    // Equality and hash depend only on the criteria, so m_skipPaths does not affect equality.
    return m_criteria.Equals(other.m_criteria);
  }

  /// <summary>
  /// Returns true if the other query is a text search criteria filter equal to the internal one.
  /// </summary>
  /// <param name="other"></param>
  /// <returns></returns>
  public virtual bool Equals(ILibraryFilter?other)
    => Equals(other as SearchCriteriaLibraryFilter);

  /// <summary>
  /// Returns true if the other query is a text search criteria filter equal to the internal one.
  /// </summary>
  /// <param name="obj"></param>
  /// <returns></returns>
  public override bool Equals(object? obj)
  {
    if (obj == null)
      return false;
    if (ReferenceEquals(this, obj))
      return true;
    return Equals(obj as ILibraryFilter);
  }

  /// <summary>
  /// Returns a hash code based on the internal search criteria.
  /// </summary>
  /// <returns></returns>
  public override int GetHashCode() => m_criteria.GetHashCode();
}
