/*
 * Base for filters that test a value against an identity range's set of ids. ToString lists the
 * ids, for example TypeName(1,2,3).
 */
namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class IdentityFilterRange<TMeasurePoint, TMeasureRange> : MeasureFilterRange<TMeasurePoint, TMeasureRange>
	where TMeasurePoint : struct
	where TMeasureRange : IdentityRange<TMeasurePoint>
{
	public IdentityFilterRange(TMeasureRange range)
		: base(range)
	{
	}

	public override string ToString()
	{
		return GetType().Name + "(" + string.Join<TMeasurePoint>(",", base.Range) + ")";
	}
}
