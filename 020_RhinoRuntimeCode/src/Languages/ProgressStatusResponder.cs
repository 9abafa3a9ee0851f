namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Adds no members. It pairs query responding with IProgressWaitStateResponder.
  /// </summary>
  public class ProgressStatusResponder : LanguageQueryResponder, IProgressWaitStateResponder
  {
    /// <summary>
    /// Initializes a new instance of the ProgressStatusResponder class.
    /// </summary>
    public ProgressStatusResponder() : base()
    {
    }
  }
}
