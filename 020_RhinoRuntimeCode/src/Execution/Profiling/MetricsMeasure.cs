/*
 * Contracts for a profiling measure with Begin, End and Reset calls that computes a value per
 * frame and a range per result. IMeasureByContext adds per-context begin and end hooks.
 */
namespace Rhino.Runtime.Code.Execution.Profiling
{
    public interface IMeasure
    {
        MeasureIdentity Id { get; }

        void Begin();

        void End();

        object Compute(ExecFrame frame);

        IMeasureRange ComputeRange(IQueryResult results);

        void Reset();
    }

    public interface IMeasureByContext : IMeasure
    {
        void BeginContext(ContextIdentity context);

        void EndContext(ContextIdentity context);
    }
}
