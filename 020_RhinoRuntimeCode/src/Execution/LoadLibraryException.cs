namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Represents a failure to load assembly.
  /// </summary>
  public class LoadLibraryException : ExecuteException
  {
    /// <summary>
    /// Initializes a new instance of this class.
    /// </summary>
    /// <param name="path">File path source.</param>
    public LoadLibraryException(string path)
      : base($"Assembly does not exist at {path}")
    {
    }
  }
}
