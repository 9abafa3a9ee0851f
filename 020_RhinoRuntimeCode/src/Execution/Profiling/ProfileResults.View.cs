/*
 * A filtered, read-only view over the entries collected by a ProfileResults, showing only the
 * values of selected measures. Queries receive one of these as their result. Filter never changes
 * a view; it returns a new View with the extra filters appended, so views can be chained. Every
 * read goes through FilterEntries, which takes the owner's data lock, projects each entry onto the
 * measure positions and keeps only entries passing all filters. Run and context lookups read RunId
 * and ContextId values from those entries and fall back to the owner's run-to-context map.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Execution.Profiling.Measures;

namespace Rhino.Runtime.Code.Execution.Profiling;

internal sealed partial class ProfileResults : IQueryCollection, IEnumerable<IQuery>, IEnumerable, System.Collections.Specialized.INotifyCollectionChanged
{
	/// <summary>
	/// Backed by a private empty ProfileResults, so a query can hold a usable result before any
	/// data is recorded.
	/// </summary>
	public static View EmptyResultView { get; } = new View();

	public sealed class View : IExecTracerResults, IQueryResult, IEnumerable<IQueryResultEntry>, IEnumerable
	{
		private readonly List<IMeasureFilter> _filters;

		private readonly MeasureIdentity[] _measures;
        /// <summary>
        /// Positions of this view's measures in the owner's measure list, fixed at construction,
        /// with unknown ids dropped. Entries store one value per measure in list order. Example:
        /// owner measures [Run, Context, Time] and view measures [Time, Run] give [2, 0].
        /// </summary>
        private readonly int[] _measureidx;
        private readonly ProfileResults _results;

        public int GetRunCount()
		{
			// Reads the RunId from the last entry that passes this view's filters.
			return LastEntry.GetValue<RunId>().Value;
		}

		public ContextIdentity GetLastContext()
		{
			return LastEntry.GetValue<ContextId>().Value;
		}

		public ContextIdentity GetLastContext(int run)
		{
			// Prefers the context of the run's last recorded entry. A run with no entries yet
			// falls back to the context stored by BeginContextGroup; otherwise the run is reported
			// missing.
			IQueryResult queryResult = Filter(new RunFilter((RunId)run));
			if (queryResult.Any())
			{
				return queryResult.Last().GetValue<ContextId>().Value;
			}
			if (_results._runContexts.TryGetValue(run, out var value))
			{
				return value;
			}
			throw new MissingRunException(run);
		}

		public IEnumerable<ContextIdentity> GetContexts(int run)
		{
			// Yields the group context first, then every entry's context, so the same context can
			// appear more than once. Being an iterator, it throws MissingRunException only during
			// enumeration, and only when nothing was found at all.
			bool hasCtx = _results._runContexts.TryGetValue(run, out var ctx);
			if (hasCtx)
			{
				yield return ctx;
			}
			IQueryResult queryResult = Filter(new RunFilter((RunId)run));
			if (queryResult.Any())
			{
				foreach (IQueryResultEntry item in queryResult)
				{
					yield return item.GetValue<ContextId>().Value;
				}
			}
			else if (!hasCtx)
			{
				throw new MissingRunException(run);
			}
		}

		/// <summary>
		/// Re-runs the whole filter on each access, under the lock.
		/// </summary>
		public int Count => FilterEntries().Count();

		public IQueryResult Filter(IEnumerable<IMeasureFilter> filters)
		{
			// The filter list is copied so this view keeps its own filters.
			List<IMeasureFilter> list = new List<IMeasureFilter>(_filters);
			list.AddRange(filters);
			return new View(_results, _measures, list);
		}

		public IQueryResult Filter(IMeasureFilter filter)
		{
			List<IMeasureFilter> filters = new List<IMeasureFilter>(_filters) { filter };
			return new View(_results, _measures, filters);
		}

		public IQueryResultEntry FirstEntry => FilterEntries().FirstOrDefault() ?? ProfileResultsEntry.EmptyView;

		public IQueryResultEntry LastEntry => FilterEntries().LastOrDefault() ?? ProfileResultsEntry.EmptyView;

		public TMeasure GetMeasure<TMeasure>() where TMeasure : IMeasure
		{
			// Searches only the owner's measures whose ids this view selected, and returns the
			// first one assignable to TMeasure, or default.
			foreach (IMeasure item in _results._measures.Where((IMeasure m) => _measures.Contains(m.Id)))
			{
				if (typeof(TMeasure).IsAssignableFrom(item.GetType()))
				{
					return (TMeasure)(object)item;
				}
			}
			return default(TMeasure);
		}

		public TType GetRange<TMeasure, TType>() where TMeasure : IMeasure
		{
			TMeasure measure = GetMeasure<TMeasure>();
			if (measure != null)
			{
				// The range is computed over this view, so it reflects only filtered entries; a
				// range of another type than TType throws on the cast.
				return (TType)(object)measure.ComputeRange(this);
			}
			return default(TType);
		}

		public IEnumerable<TValue> GetValues<TMeasure, TValue>() where TMeasure : IMeasure
		{
			List<TValue> list = new List<TValue>();
			foreach (IQueryResultEntry item in FilterEntries())
			{
				// TMeasure plays no part here. Each entry contributes its first selected value of
				// type TValue, and null values are skipped.
				TValue value = item.GetValue<TValue>();
				if (value != null)
				{
					list.Add(value);
				}
			}
			return list;
		}

		public View()
		{
			_results = new ProfileResults();
			_measures = System.Array.Empty<MeasureIdentity>();
			_measureidx = System.Array.Empty<int>();
			_filters = new List<IMeasureFilter>();
		}

		public View(ProfileResults results, MeasureIdentity[] measures)
		{
			if (results == null)
			{
				throw new System.ArgumentNullException("results");
			}
			_results = results;
			_measures = measures;
			// Measure positions are resolved once; measures added to the owner later are not
			// visible through this view.
			MeasureIdentity[] resultMeasures = _results.Measures.Select((IMeasure m) => m.Id).ToArray();
			_measureidx = _measures.Select((MeasureIdentity mid) => System.Array.IndexOf(resultMeasures, mid)).Where((int i) => i >= 0).ToArray();
			_filters = new List<IMeasureFilter>();
		}

		public View(ProfileResults results, MeasureIdentity[] measures, IMeasureFilter filter)
			: this(results, measures)
		{
			// The chained constructor set an empty filter list; it is replaced here.
			_filters = new List<IMeasureFilter> { filter };
		}

		public View(ProfileResults results, MeasureIdentity[] measures, IEnumerable<IMeasureFilter> filters)
			: this(results, measures)
		{
			_filters = new List<IMeasureFilter>(filters);
		}

		public IEnumerator<IQueryResultEntry> GetEnumerator()
		{
			return FilterEntries().GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		private IEnumerable<IQueryResultEntry> FilterEntries()
		{
			lock (_results._datalock)
			{
				// ToArray materialises inside the lock so callers enumerate a snapshot, not the
				// live entry list.
				return (from e in from e in _results._entries
					select e.GetView(_measureidx)
						where _filters.All((IMeasureFilter f) => e.Passes(f))
						select e).ToArray();
			}
		}
	}
}
