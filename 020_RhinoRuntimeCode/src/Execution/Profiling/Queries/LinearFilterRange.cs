/*
 * Base for filters that test a value against a linear range; ToString shows its bounds as
 * TypeName(min -> max).
 */
namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class LinearFilterRange<TMeasurePoint, TMeasureRange> : MeasureFilterRange<TMeasurePoint, TMeasureRange>
	where TMeasurePoint : struct
	where TMeasureRange : LinearRange<TMeasurePoint>
{
	public LinearFilterRange(TMeasureRange range)
		: base(range)
	{
	}

	public override string ToString()
	{
		return $"{GetType().Name}({base.Range.Min} -> {base.Range.Max})";
	}
}
