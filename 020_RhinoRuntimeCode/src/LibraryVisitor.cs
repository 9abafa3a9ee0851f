namespace Rhino.Runtime.Code;

/// <summary>
/// A library visitor.
/// </summary>
/// <remarks>
/// Implementers of this class can be passed to `Traverse` instances to be notified of
/// each code and path encountered along the way. It also detects the direction of travel
/// when passed to a HostPath-scoped `Traverse` calls, detecting start and stop edge cases.
/// </remarks>
public abstract class LibraryVisitor : ILibraryVisitor
{
  /// <inheritdoc cref="IDisposable.Dispose"/>
  public void Dispose()
  {
    // The virtual overload lets derived visitors release their resources; no finalizer runs after
    // an explicit Dispose.
    Dispose(true);
    GC.SuppressFinalize(this);
  }

  /// <inheritdoc cref="IDisposable.Dispose()"/>
  protected virtual void Dispose(bool disposing) { }

  /// <inheritdoc cref="ILibraryVisitor.Begin"/>
  public abstract void Begin();

  /// <inheritdoc cref="ILibraryVisitor.Visit(ILibraryPath)"/>
  public abstract void Visit(ILibraryPath path);

  /// <inheritdoc cref="ILibraryVisitor.Visit(ICode)"/>
  public abstract void Visit(ICode code);

  /// <inheritdoc cref="ILibraryVisitor.End"/>
  public abstract void End();
}
