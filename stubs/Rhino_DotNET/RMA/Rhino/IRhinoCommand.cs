// Stand-in for the older host API's command interface.
namespace RMA.Rhino
{
  public abstract class IRhinoCommand
  {
    public enum result
    {
      success = 0,
      cancel = 1,
      nothing = 2,
      failure = 3,
      unknown_command = 4,
      cancel_modeless_dialog = 5,
      exit_rhino = 0x0fffffff
    }
  }
}
