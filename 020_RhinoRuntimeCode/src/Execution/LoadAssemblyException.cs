namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Represents a failure to load an assembly a project carries.
  /// </summary>
  public class LoadAssemblyException : ExecuteException
  {
    /// <summary>
    /// Initializes a new instance of this class.
    /// </summary>
    /// <param name="message">What failed to load.</param>
    public LoadAssemblyException(string message)
      : base(message)
    {
    }
  }
}
