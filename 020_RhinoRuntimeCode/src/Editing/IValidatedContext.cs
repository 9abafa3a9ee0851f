namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Raised when the edits of a validated context change its result.
  /// </summary>
  public delegate void ValidatedContextHandler(IValidatedContext context);

  /// <summary>
  /// An edit context whose edits are validated: Result tells whether they can be applied.
  /// </summary>
  public interface IValidatedContext
  {
    Result Result { get; }

    event ValidatedContextHandler Edited;
  }
}
