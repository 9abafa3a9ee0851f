/*
 * A range given by Min and Max bounds.
 */
namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class LinearRange<TMeasurePoint> : MeasureRange<TMeasurePoint> where TMeasurePoint : struct
{
	public TMeasurePoint Min { get; }

	public TMeasurePoint Max { get; }

	public LinearRange(TMeasurePoint min, TMeasurePoint max)
	{
		Min = min;
		Max = max;
	}

	public bool Equals(LinearRange<TMeasurePoint> other)
	{
		if (other == null)
		{
			return false;
		}
		// Equal only when both bounds are equal. The IMeasureRange overload returns false for any
		// range that is not a LinearRange of the same point type.
		if (Min.Equals(other.Min))
		{
			return Max.Equals(other.Max);
		}
		return false;
	}

	public override bool Equals(IMeasureRange other)
	{
		return Equals(other as LinearRange<TMeasurePoint>);
	}

	public override string ToString()
	{
		return string.Format("{0}({1} -> {2})", GetType().Name, Min, Max);
	}
}
