/*
 * A range defined by a distinct set of ids rather than bounds. Equality is set equality, and
 * enumeration walks Ids in array order through a small enumerator.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class IdentityRange<TMeasurePoint> : MeasureRange<TMeasurePoint> where TMeasurePoint : struct
{
	private class Enumerator : System.Collections.Generic.IEnumerator<TMeasurePoint>, IDisposable, IEnumerator
	{
		private readonly IdentityRange<TMeasurePoint> _range;

		/// <summary>
		/// -1 means before the first id, so the first MoveNext reads Ids[0].
		/// </summary>
		private int _position = -1;

		object IEnumerator.Current => Current;

		public TMeasurePoint Current { get; private set; }

		public Enumerator(IdentityRange<TMeasurePoint> range)
		{
			_range = range;
			// Current holds the empty id until MoveNext succeeds.
			Current = range.m_emptyid;
		}

		public bool MoveNext()
		{
			_position++;
			if (_position < _range.Ids.Length)
			{
				Current = _range.Ids[_position];
				return true;
			}
			return false;
		}

		public void Reset()
		{
			Current = _range.m_emptyid;
		}

		public void Dispose()
		{
		}
	}

	protected TMeasurePoint m_emptyid;

	public TMeasurePoint[] Ids { get; }

	public IdentityRange(System.Collections.Generic.IEnumerable<TMeasurePoint> range, TMeasurePoint emptyid)
	{
		m_emptyid = emptyid;
		// Duplicates are removed; the resulting order is whatever the set gives.
		Ids = new HashSet<TMeasurePoint>(range).ToArray();
	}

	public bool Equals(IdentityRange<TMeasurePoint> other)
	{
		if (other == null)
		{
			return false;
		}
		// Order-insensitive: ids {1,2} equal {2,1}.
		return Ids.ToHashSet().SetEquals(other.Ids.ToHashSet());
	}

	public override bool Equals(IMeasureRange other)
	{
		return Equals(other as IdentityRange<TMeasurePoint>);
	}

	public override string ToString()
	{
		return GetType().Name + "(" + string.Join(",", Ids) + ")";
	}

	public override System.Collections.Generic.IEnumerator<TMeasurePoint> GetEnumerator()
	{
		return new Enumerator(this);
	}
}
