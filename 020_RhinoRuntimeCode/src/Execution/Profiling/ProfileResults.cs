/*
 * Records profiling data for executions and serves it to a collection of queries. A run calls
 * Begin, then BeginContextGroup and BeginContext, ComputeMeasures once per frame, EndContext and
 * End. Each of these takes _datalock. ComputeMeasures appends one entry with a value from each
 * active measure, in list order, then lets every query recompute its metrics. Adding a query
 * merges its required measures into the active list and gives it a View over the default measures
 * plus those. Reset clears all data and rebuilds the measures from defaults and every query's
 * requirements.
 */
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Rhino.Runtime.Code.Execution.Profiling.Measures;

namespace Rhino.Runtime.Code.Execution.Profiling;

internal sealed partial class ProfileResults : IQueryCollection, System.Collections.Generic.IEnumerable<IQuery>, IEnumerable, INotifyCollectionChanged
{
	/// <summary>
	/// Guards entries, run contexts and measure iteration; Views lock on it too when reading
	/// entries.
	/// </summary>
	private readonly object _datalock = new object();
	
	private readonly List<ProfileResultsEntry> _entries = new List<ProfileResultsEntry>();

	private readonly Dictionary<int, ContextIdentity> _runContexts = new Dictionary<int, ContextIdentity>();

	/// <summary>
	/// Run and context measures come first and are always present. Defaults survive Reset, unlike
	/// measures added only by queries.
	/// </summary>
	private readonly List<IMeasure> _defaultMeasures = new List<IMeasure>
	{
		new RunMeasure(),
		new ContextMeasure()
	};

	/// <summary>
	/// The order of this list defines each value's position in an entry, and views index entries by
	/// those positions.
	/// </summary>
	private readonly List<IMeasure> _measures = new List<IMeasure>();

	private readonly List<IQuery> _queries = new List<IQuery>();

	public IEnumerable<ProfileResultsEntry> Entries => _entries;

	public ProfileResults()
	{
		_measures.AddRange(_defaultMeasures);
	}

	public IEnumerable<IMeasure> Measures => _measures.AsEnumerable();

	public View GetResultView()
	{
		return new View(this, new List<MeasureIdentity>(_measures.Select((IMeasure m) => m.Id)).ToArray());
	}

	public ProfileResults WithDefaultMeasures(IEnumerable<IMeasure> measures)
	{
		foreach (IMeasure measure in measures)
		{
			// A measure whose id is already a default is skipped. It is added to both lists, so it
			// is active now and after every Reset.
			if (!_defaultMeasures.Any((IMeasure m) => m.Id.Equals(measure.Id)))
			{
				_defaultMeasures.Add(measure);
				_measures.Add(measure);
			}
		}
		return this;
	}

	public TMeasure GetMeasure<TMeasure>()
	{
		// Returns the first active measure of that type, or default when none is active.
		return _measures.OfType<TMeasure>().FirstOrDefault();
	}

	public void Begin()
	{
		lock (_datalock)
		{
			// Query metrics are cleared before the measures begin, so a run never mixes in metrics
			// from the previous one.
			ResetMetrics();
			foreach (IMeasure measure in _measures)
			{
				measure.Begin();
			}
		}
	}

	public void BeginContextGroup(ContextIdentity contextId)
	{
		lock (_datalock)
		{
			// Keyed by RunMeasure's current value cast to int. Another call in the same run
			// overwrites the stored context.
			int key = (int)GetMeasure<RunMeasure>().Current;
			_runContexts[key] = contextId;
		}
	}

	public void BeginContext(ContextIdentity contextId)
	{
		lock (_datalock)
		{
			foreach (IMeasureByContext item in _measures.OfType<IMeasureByContext>())
			{
				item.BeginContext(contextId);
			}
		}
	}

	public void ComputeMeasures(ExecFrame frame)
	{
		lock (_datalock)
		{
			ProfileResultsEntry profileResultsEntry = new ProfileResultsEntry();
			foreach (IMeasure measure in _measures)
			{
				// One value per measure in _measures order; this keeps the positions that views
				// rely on.
				profileResultsEntry.AddValue(measure.Compute(frame));
			}
			_entries.Add(profileResultsEntry);
			ComputeMetrics();
		}
	}

	public void EndContext(ContextIdentity contextId)
	{
		lock (_datalock)
		{
			foreach (IMeasureByContext item in _measures.OfType<IMeasureByContext>())
			{
				item.EndContext(contextId);
			}
		}
	}

	public void End()
	{
		lock (_datalock)
		{
			foreach (IMeasure measure in _measures)
			{
				measure.End();
			}
			ComputeMetrics();
		}
	}

	public void Reset()
	{
		lock (_datalock)
		{
			ResetMetrics();
			foreach (IMeasure measure in _measures)
			{
				measure.Reset();
			}
			_entries.Clear();
			_runContexts.Clear();
			// Measures rebuilt from defaults, then AddQueryMeasures re-adds each query's needs and
			// gives every query a fresh View with matching positions.
			_measures.Clear();
			_measures.AddRange(_defaultMeasures);
			AddQueryMeasures();
		}
	}

	public event NotifyCollectionChangedEventHandler CollectionChanged;
	public bool IsReadOnly { get; private set; }
	public int Count => _queries.Count;

	public bool Contains(IQuery query)
	{
		return _queries.Contains(query);
	}

	public bool Contains<TQuery>() where TQuery : IQuery
	{
		foreach (IQuery query in _queries)
		{
			if (typeof(TQuery).IsAssignableFrom(query.GetType()))
			{
				return true;
			}
		}
		return false;
	}

	public void Add(IQuery query)
	{
		// A query whose Id is already registered is ignored without raising CollectionChanged.
		if (_queries.Any((IQuery q) => q.Id.Equals(query.Id)))
		{
			return;
		}
		AddQueryWithResults(query);
		CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, query));
	}

	public bool Remove(IQuery query)
	{
		if (_queries.Remove(query))
		{
			// A removed query is given the empty result. Its measures stay active until the next
			// Reset.
			query.Result = EmptyQueryResults.Empty;
			CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, query));
			return true;
		}
		return false;
	}

	public void Clear()
	{
		foreach (IQuery query in _queries)
		{
			// Every query is detached from its results before the list is emptied; a single Reset
			// notification is raised.
			query.Result = EmptyQueryResults.Empty;
		}
		_queries.Clear();
		CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
	}

	IEnumerator IEnumerable.GetEnumerator()
	{
		return GetEnumerator();
	}

	public IEnumerator<IQuery> GetEnumerator()
	{
		return _queries.GetEnumerator();
	}

	private void ComputeMetrics()
	{
		foreach (IQuery query in _queries)
		{
			query.ComputeMetrics();
		}
	}

	private void ResetMetrics()
	{
		foreach (IQuery query in _queries)
		{
			query.ResetMetrics();
		}
	}

	private void AddQueryMeasures()
	{
		foreach (IQuery query in _queries)
		{
			AddQueryMeasuresWithResults(query);
		}
	}

	private void AddQueryWithResults(IQuery query)
	{
		_queries.Add(query);
		AddQueryMeasuresWithResults(query);
	}

	private void AddQueryMeasuresWithResults(IQuery query)
	{
		AppendMeasures(query.RequiredMeasures);
		// The view's measures are the default ids first, then the query's required ids in order,
		// without duplicates.
		List<MeasureIdentity> list = new List<MeasureIdentity>(_defaultMeasures.Select((IMeasure m) => m.Id));
		foreach (IMeasure requiredMeasure in query.RequiredMeasures)
		{
			if (!list.Contains(requiredMeasure.Id))
			{
				list.Add(requiredMeasure.Id);
			}
		}
		query.Result = new View(this, list.ToArray());
	}

	private void AppendMeasures(IEnumerable<IMeasure> measures)
	{
		foreach (IMeasure measure in measures)
		{
			// Measures are matched by id, so a second instance with the same id is not added.
			if (!_measures.Any((IMeasure m) => m.Id.Equals(measure.Id)))
			{
				_measures.Add(measure);
			}
		}
	}
}
