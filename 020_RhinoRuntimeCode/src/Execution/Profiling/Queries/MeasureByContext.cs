/*
 * Measure base whose BeginContext and EndContext hooks do nothing unless overridden;
 * ProfileResults calls them around each context.
 */
namespace Rhino.Runtime.Code.Execution.Profiling.Queries;

public abstract class MeasureByContext<TMeasurePoint, TMeasureRange> : Measure<TMeasurePoint, TMeasureRange>, IMeasureByContext, IMeasure where TMeasurePoint : struct where TMeasureRange : class, IMeasureRange
{
	public virtual void BeginContext(ContextIdentity context)
	{
	}

	public virtual void EndContext(ContextIdentity context)
	{
	}
}
