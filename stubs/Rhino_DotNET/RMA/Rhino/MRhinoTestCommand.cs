// Stand-in for the older host API's test command base.
namespace RMA.Rhino
{
  public abstract class MRhinoTestCommand : MRhinoCommand
  {
  }
}
