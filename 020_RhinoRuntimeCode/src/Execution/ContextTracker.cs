// ReSharper disable InconsistentNaming


namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Provides base implementation for <see cref="IContextTracker"/> items.
/// </summary>
public abstract class ContextTracker : IContextTracker
{
	// Test if context has been setup.
	public abstract bool HasContext { get; }

	// Context Identity of the last built assembly.
	public abstract ContextIdentity CurrentContextId { get; }
}
