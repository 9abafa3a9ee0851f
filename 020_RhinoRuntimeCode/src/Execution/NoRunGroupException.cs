/*
 * Exception for a stop request when no run group of the given build kind exists; it records that
 * kind.
 */
namespace Rhino.Runtime.Code.Execution;

public class NoRunGroupException : ExecuteException
{
	public BuildKind BuildKind { get; }

	public NoRunGroupException(BuildKind buildKind)
		: base(string.Format("No {0} group exists to stop", buildKind))
	{
		BuildKind = buildKind;
	}
}
