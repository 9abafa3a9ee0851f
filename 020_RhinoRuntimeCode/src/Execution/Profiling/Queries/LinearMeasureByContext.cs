/*
 * Context-aware counterpart of LinearMeasure. m_min and m_max are fields for subclasses; m_zero is
 * set from the constructor.
 */
namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class LinearMeasureByContext<TMeasurePoint, TMeasureRange> : MeasureByContext<TMeasurePoint, TMeasureRange>
	where TMeasurePoint : struct
	where TMeasureRange : LinearRange<TMeasurePoint>
{
	protected TMeasurePoint m_min;

	protected TMeasurePoint m_max;

	protected TMeasurePoint m_zero;

	public LinearMeasureByContext(TMeasurePoint zero)
	{
		m_zero = zero;
	}
}
