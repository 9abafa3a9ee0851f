/*
 * Supplies a do-nothing result set and a base class for query views. EmptyQueryResults answers
 * every call with zero, null, default or an empty sequence, and both Filter overloads hand back
 * the same instance, so chained filtering stays empty. QueryViewContext holds a title, a query and
 * a control, and routes each assignment of options, filters or theme to an overridable hook.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Empty result set.
  /// </summary>
  public sealed class EmptyQueryResults : IQueryResult
  {
    public EmptyQueryResults()
    {
    }

    /// <inheritdoc />
    public int Count => default;

    /// <inheritdoc />
    public IQueryResult Filter(IMeasureFilter filter) => this;

    /// <inheritdoc />
    public IQueryResult Filter(IEnumerable<IMeasureFilter> filters) => this;

    /// <inheritdoc />
    public IQueryResultEntry FirstEntry => default;

    /// <inheritdoc />
    public IQueryResultEntry LastEntry => default;

    /// <summary>
    /// One shared instance, which Query.Result starts with, so a query has a result to read before
    /// any run.
    /// </summary>
    public static EmptyQueryResults Empty { get; } = new EmptyQueryResults();

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }

    /// <inheritdoc />
    public IEnumerator<IQueryResultEntry> GetEnumerator()
    {
      return Enumerable.Empty<IQueryResultEntry>().GetEnumerator();
    }

    /// <inheritdoc />
    public TMeasure GetMeasure<TMeasure>() where TMeasure : IMeasure
    {
      // For a reference-type measure this yields null, so callers get null rather than a measure.
      return default;
    }

    /// <inheritdoc />
    public IEnumerable<TValue> GetValues<TMeasure, TValue>() where TMeasure : IMeasure
    {
      return Enumerable.Empty<TValue>();
    }

    /// <inheritdoc />
    public TRange GetRange<TMeasure, TRange>() where TMeasure : IMeasure
    {
      return default;
    }
  }

  /// <summary>
  /// Query of profiler events.
  /// </summary>
  public abstract class QueryViewContext<TControl, TQuery> : IQueryViewContext<TControl>, IDisposable where TQuery : IQuery, new()
  {
    private QueryViewOptions _options = QueryViewOptions.Default;

    private QueryViewFilters _filters = QueryViewFilters.Empty;
    private QueryViewTheme _theme = QueryViewTheme.Empty;

    public QueryViewContext(string title, TQuery query, TControl control)
    {
      // A null title is stored as an empty string, so Title is never null.
      Title = title ?? string.Empty;
      Query = query;
      Control = control;
    }

    /// <inheritdoc />
    public string Title { get; }
    /// <inheritdoc />
    public TControl Control { get; }

    /// <inheritdoc />
    public event QueryContextEventHandler<TControl> FiltersChanged;

    /// <inheritdoc />
    public QueryViewOptions Options
    {
      get => _options;
      set
      {
        _options = value;
        OnOptionsSet();
      }
    }

    /// <inheritdoc />
    public QueryViewFilters Filters
    {
      get => _filters;
      set
      {
        // The field is set first, so the hook and the FiltersChanged handlers all see the new
        // filters; by default the hook calls Render, so the view redraws before subscribers are
        // told. Assigning the same filters again still re-renders and raises the event.
        _filters = value;
        OnFiltersSet();
        FiltersChanged?.Invoke(this);
      }
    }

    /// <inheritdoc />
    public QueryViewTheme Theme
    {
      get => _theme;
      set
      {
        _theme = value;
        OnThemeSet();
      }
    }

    IQuery IQueryViewContext<TControl>.Query => Query;

    public TQuery Query { get; }

    public abstract void Render();

    protected virtual void OnOptionsSet()
    {
    }

    protected virtual void OnFiltersSet()
    {
      Render();
    }

    protected virtual void OnThemeSet()
    {
    }

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Holds nothing to release here; subclasses override it to free what they own.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
    }
  }
}
