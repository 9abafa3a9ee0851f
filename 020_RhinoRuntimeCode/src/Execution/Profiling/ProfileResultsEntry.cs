/*
 * One row of profiling data: values appended in measure order. Its View exposes only the values at
 * selected positions, and reads typed values and tests filters against them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Profiling;

internal sealed class ProfileResultsEntry : System.Collections.Generic.IEnumerable<object>, IEnumerable
{
	private readonly List<object> _values = new List<object>();

	/// <summary>
	/// A view over an empty entry with no positions: GetValue yields default and every filter
	/// fails.
	/// </summary>
	public static IQueryResultEntry EmptyView { get; } = new View();

	public System.Collections.Generic.IEnumerable<object> Values => _values.AsEnumerable();

	public void AddValue(object value)
	{
		_values.Add(value);
	}

	public IQueryResultEntry GetView(int[] measures)
	{
		return new View(this, measures);
	}

	IEnumerator IEnumerable.GetEnumerator()
	{
		return GetEnumerator();
	}

	public System.Collections.Generic.IEnumerator<object> GetEnumerator()
	{
		return _values.GetEnumerator();
	}

	public override string ToString()
	{
		return "Entry[ " + string.Join(", ", Values) + " ]";
	}

	public sealed class View : IQueryResultEntry, System.Collections.Generic.IEnumerable<object>, IEnumerable
	{
		private readonly ProfileResultsEntry _entry;

		private readonly int[] _measures;

		/// <summary>
		/// The number of selected positions, not the number of stored values.
		/// </summary>
		public int Count => _measures.Length;

		public TValue GetValue<TValue>()
		{
			// The first selected value of type TValue, or default when none matches.
			return FindValues<TValue>().FirstOrDefault();
		}

		public bool Passes(System.Collections.Generic.IEnumerable<IMeasureFilter> filters)
		{
			return filters.All((IMeasureFilter f) => Passes(f));
		}

		public bool Passes(IMeasureFilter filter)
		{
			// Passes when any selected value passes. Filters reject values of other types, so in
			// effect the value of the matching type decides. No positions means false.
			return FindValues().Any((object v) => filter.Passes(v));
		}

		public View()
		{
			_entry = new ProfileResultsEntry();
			_measures = System.Array.Empty<int>();
		}

		public View(ProfileResultsEntry entry, int[] measures)
		{
			if (entry == null)
			{
				throw new System.ArgumentNullException("entry");
			}
			_entry = entry;
			_measures = measures;
		}

		private System.Collections.Generic.IEnumerable<object> FindValues()
		{
			// Selection is by position in the entry, so values come in entry order, not in the
			// order of the indices.
			return _entry.Values.Where((object v, int vi) => _measures.Contains(vi));
		}

		private System.Collections.Generic.IEnumerable<TValue> FindValues<TValue>()
		{
			return FindValues().OfType<TValue>();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		public System.Collections.Generic.IEnumerator<object> GetEnumerator()
		{
			return FindValues().GetEnumerator();
		}
	}
}
