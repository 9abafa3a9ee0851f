/*
 * Context-aware counterpart of IdentityMeasure, with a m_uniques set of distinct points available
 * to subclasses.
 */
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class IdentityMeasureByContext<TMeasurePoint, TMeasureRange> : MeasureByContext<TMeasurePoint, TMeasureRange>
	where TMeasurePoint : struct
	where TMeasureRange : IdentityRange<TMeasurePoint>
{
	protected HashSet<TMeasurePoint> m_uniques = new HashSet<TMeasurePoint>();

	protected IdentityMeasureByContext()
	{
	}
}
