using System;
using Rhino;
using Rhino.Render;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Represents the CloseRenderWindow command.
  /// </summary>
  public class CloseRenderWindowCommand : Command
  {
    /// <summary>
    /// Returns the English name of the command.
    /// </summary>
    public override string EnglishName
    {
      get
      {
        return LOC.COMMANDNAME("CloseRenderWindow");
      }
    }

    /// <summary>
    /// Runs the command.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Nothing to do when no render window was closed.
      if (!UnsafeNativeMethods.RHC_CloseRenderWindow())
        return Result.Nothing;

      // A forced full collection, then waiting on finalizers, so managed objects tied to the
      // closed window are finalized before the command ends.
      GC.Collect(int.MaxValue, GCCollectionMode.Forced);
      GC.WaitForPendingFinalizers();

      return Result.Success;
    }
  }
}
