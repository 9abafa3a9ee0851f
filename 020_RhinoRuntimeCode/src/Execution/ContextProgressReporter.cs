namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Represents reported progress of a contextual operation.
  /// </summary>
  public abstract class ContextProgressReporter : ProgressReporter
  {
    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="ContextProgressReporter"/> class.
    /// </summary>
    protected ContextProgressReporter(bool verbose = false) : base(verbose) { }

    #endregion
  }
}
