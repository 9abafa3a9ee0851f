/*
 * A set of passed entry indices. A null PassedEntries, as in Everything, stands for no
 * restriction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public sealed class FilterResult : IEquatable<FilterResult>
{
	public static FilterResult Everything { get; } = new FilterResult();

	public int[] PassedEntries { get; }

	public FilterResult()
	{
	}

	public FilterResult(int[] passed)
	{
		if (passed == null)
		{
			throw new System.ArgumentNullException("passed");
		}
		// Duplicates are dropped, and the original order is not kept.
		PassedEntries = new HashSet<int>(passed).ToArray();
	}

	public bool Equals(FilterResult other)
	{
		if (other == null)
		{
			return false;
		}
		if (PassedEntries == null && other.PassedEntries == null)
		{
			return true;
		}
		if (PassedEntries == null || other.PassedEntries == null)
		{
			return false;
		}
		// Order-insensitive: [3,1] equals [1,3].
		return new HashSet<int>(other.PassedEntries).SetEquals(PassedEntries);
	}
}
