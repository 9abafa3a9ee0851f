namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Provides an implementation of IDisposable meant to clean up any initialized
/// resources after a user code block has been ran.
/// </summary>
public class RunGroup : IDisposable
{
	public Code Code { get; }
	public RunContext Context { get; }
	public bool HasContext { get; }

	public bool IsTracing { get; }

	public RunGroup(Code code)
	{
		// Without a context, HasContext stays false and Dispose calls the parameterless End.
		Code = code;
	}

	public RunGroup(
		Code code,
		RunContext context)
	{
		Code = code;
		Context = context;
		HasContext = true;
		// True for any build kind ordered after Compile.
		IsTracing = context.BuildKind > BuildKind.Compile;
	}

	protected virtual void End(
		RunContext context)
	{
		Code.EndRun(context);
	}

	protected virtual void End()
	{
		Code.EndRun();
	}

	// cleanup work
	public void Dispose()
	{
		if (Context == null)
			End();
		else
			End(Context);
		// The run is ended before the group is released.
		Code.EndRunGroup(this);
		GC.SuppressFinalize(this);
	}
}
