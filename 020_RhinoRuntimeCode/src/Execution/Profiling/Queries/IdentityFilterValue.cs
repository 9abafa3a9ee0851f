/*
 * Base for filters matching a single identity value, exposed as Id; ToString prints the type name
 * and the value.
 */
namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class IdentityFilterValue<TMeasurePoint> : MeasureFilterValue<TMeasurePoint> where TMeasurePoint : struct
{
	public TMeasurePoint Id => base.Value;

	public IdentityFilterValue(TMeasurePoint point)
		: base(point)
	{
	}

	public override string ToString()
	{
		return $"{GetType().Name}({base.Value})";
	}
}
