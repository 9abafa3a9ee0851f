namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

/// <summary>
/// Base filter passing values that the range contains, or, when Exclude is set, values it does not
/// contain.
/// </summary>
public abstract class MeasureFilterRange<TMeasurePoint, TMeasureRange> : IMeasureFilter where TMeasurePoint : struct where TMeasureRange : MeasureRange<TMeasurePoint>
{
	public TMeasureRange Range { get; }

	public MeasureFilterRange(TMeasureRange range)
	{
		Range = range;
	}

	public bool Exclude { get; set; }

	bool IMeasureFilter.Passes(object value)
	{
		// A value of another type always fails, even with Exclude set.
		if (value is TMeasurePoint)
		{
			TMeasurePoint arg = (TMeasurePoint)value;
			return Passes(arg);
		}
		return false;
	}

	public virtual bool Passes(TMeasurePoint value)
	{
		bool inRange = Range.Contains(value);
		if (!Exclude)
		{
			return inRange;
		}
		return !inRange;
	}
}
