namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// A responder that answers the wait states of loading languages through queries.
  /// </summary>
  public interface IProgressWaitStateResponder : IProgressQueryResponder
  {
  }
}
