/*
 * Base for measures with ordered points. m_min and m_max are fields for subclasses; m_zero is the
 * zero given at construction.
 */
namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class LinearMeasure<TMeasurePoint, TMeasureRange> : Measure<TMeasurePoint, TMeasureRange> where TMeasurePoint : struct where TMeasureRange : LinearRange<TMeasurePoint>
{
	protected TMeasurePoint m_min;

	protected TMeasurePoint m_max;

	protected TMeasurePoint m_zero;

	public LinearMeasure(TMeasurePoint zero)
	{
		m_zero = zero;
	}
}
