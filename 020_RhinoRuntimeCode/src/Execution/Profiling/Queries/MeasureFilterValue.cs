using System;

namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

/// <summary>
/// Base filter matching a single stored value.
/// </summary>
public abstract class MeasureFilterValue<TMeasurePoint> : IMeasureFilter where TMeasurePoint : struct
{
	protected TMeasurePoint Value { get; }

	public MeasureFilterValue(TMeasurePoint value)
	{
		Value = value;
	}

	public bool Exclude { get; set; }

	bool IMeasureFilter.Passes(object value)
	{
		if (value is TMeasurePoint)
		{
			TMeasurePoint arg = (TMeasurePoint)value;
			return Passes(arg);
		}
		return false;
	}

	public virtual bool Passes(TMeasurePoint value)
	{
		// Equality XOR Exclude: matching a stored value of 5, the value 5 passes unless Exclude is
		// set, and 6 passes only with Exclude.
		return Value.Equals(value) != Exclude;
	}
}
