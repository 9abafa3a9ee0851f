/*
 * Minimal view of a context: its identity and build kind.
 */
namespace Rhino.Runtime.Code.Execution
{
    public interface IExecutorContext
    {
        ContextIdentity Id { get; }
        BuildKind BuildKind { get; }
    }
}
