/*
 * Toggles a callback that answers point prompts in the "GrasshopperPlayer" context: one run
 * registers it, the next disables and drops it, and while active it supplies points and then
 * cancels.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestReplaceGetPoint : Command
  {
    #region Callback

    class CallbackTest : GetContextCallback
    {
      private int i; // 0

      public override void BeforeGetPoint(GetPoint gp, bool onMouseUp, bool get2DPoint, GetContextArgs args)
      {
        if (args.CallCount < 5)
          args.SetPoint(new Rhino.Geometry.Point3d(i, i++, i++));
        else
        {
          i = 0;
          args.SetGetResult(Rhino.Input.GetResult.Cancel);
        }
      }
    }
    #endregion


    private CallbackTest _callback;

    public override string EnglishName => nameof(TestReplaceGetPoint);

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      if (_callback != null)
      {
        _callback.DisableForAllContexts();
        _callback = null;
      }
      else
      {
        _callback = new CallbackTest();
        _callback.EnableForContext("GrasshopperPlayer");
      }
      return Rhino.Commands.Result.Success;
    }
  }
}
