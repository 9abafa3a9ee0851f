using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Filters that are used to refine a query's data and aid in visualization.
  /// </summary>
  public sealed class QueryViewFilters : IEnumerable<IMeasureFilter>
  {
    private readonly List<IMeasureFilter> _filters = new List<IMeasureFilter>();

    /// <summary>
    /// Create an empty filter object.
    /// </summary>
    public QueryViewFilters() : this(Enumerable.Empty<IMeasureFilter>())
    {
    }

    /// <summary>
    /// The incoming sequence is copied, so later changes to the caller's collection do not affect
    /// this set. A null sequence throws from the List constructor.
    /// </summary>
    public QueryViewFilters(IEnumerable<IMeasureFilter> filters)
    {
      _filters = new List<IMeasureFilter>(filters);
    }

    /// <summary>
    /// Get an instance of a filter.
    /// </summary>
    /// <typeparam name="TFilter">Type of filter to get.</typeparam>
    /// <returns>The first filter that matched if found, other wise the default.</returns>
    public TFilter Get<TFilter>() where TFilter : IMeasureFilter
    {
      // Matching is by type and includes subtypes, so the first filter in apply order that is
      // assignable to TFilter wins.
      return _filters.OfType<TFilter>().FirstOrDefault();
    }

    /// <summary>
    /// Create a new filters data set with the given filter being the first to apply. If the filter does not exist in
    /// the current filter set, the new set will contain it. If it does exist, the instance of the filter will be
    /// moved to the front of the list of filters.
    /// </summary>
    /// <typeparam name="TFilter">Type of filter.</typeparam>
    /// <param name="filter">Filter to prioritize.</param>
    /// <returns>The newly update filter set.</returns>
    public QueryViewFilters WithFirst<TFilter>(TFilter filter) where TFilter : IMeasureFilter
    {
      // Every filter assignable to TFilter is removed, not only an equal instance. Example: [a:A,
      // b:B, c:C] WithFirst(b2:B) gives [b2, a, c]. If TFilter is inferred as IMeasureFilter
      // itself, every filter matches and only the new one remains.
      var list = GetExcept<TFilter>();

      list.Insert(0, filter);
      return new QueryViewFilters(list);
    }

    /// <summary>
    /// Create a new filters data set with the given filter being the last to apply. If the filter does not exist in
    /// the current filter set, the new set will contain it. If it does exist, the instance of the filter will be
    /// moved to the back of the list of filters.
    /// </summary>
    /// <typeparam name="TFilter">Type of filter.</typeparam>
    /// <param name="filter">Filter to prioritize.</param>
    /// <returns>The newly update filter set.</returns>
    public QueryViewFilters WithLast<TFilter>(TFilter filter) where TFilter : IMeasureFilter
    {
      // The same removal rule as WithFirst applies. Example: [a:A, b:B, c:C] WithLast(a2:A) gives
      // [b, c, a2].
      var list = GetExcept<TFilter>();

      list.Add(filter);
      return new QueryViewFilters(list);
    }

    /// <summary>
    /// Remove all instance of a filter from the current filter set.
    /// </summary>
    /// <typeparam name="TFilter">Type of filter to remove.</typeparam>
    /// <returns>The newly updated filters set.</returns>
    public QueryViewFilters Without<TFilter>() where TFilter : IMeasureFilter
    {
      return new QueryViewFilters(GetExcept<TFilter>());
    }

    /// <summary>
    /// The test uses the static TFilter and the runtime type of each stored filter, so subclasses
    /// of TFilter are dropped too.
    /// </summary>
    private List<IMeasureFilter> GetExcept<TFilter>()
    {
      var list = new List<IMeasureFilter>();
      foreach (var filter in _filters)
      {
        if (typeof(TFilter).IsAssignableFrom(filter.GetType()))
        {
          continue;
        }

        list.Add(filter);
      }

      return list;
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }

    /// <inheritdoc />
    public IEnumerator<IMeasureFilter> GetEnumerator()
    {
      return _filters.GetEnumerator();
    }

    /// <summary>
    /// No member changes a set after it is built; each change returns a new set, so this one
    /// instance can be shared.
    /// </summary>
    public static QueryViewFilters Empty { get; } = new QueryViewFilters();
  }
}
