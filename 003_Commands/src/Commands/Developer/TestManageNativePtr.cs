/*
 * Hidden command that forces a full garbage collection and waits for pending finalizers to run. It
 * then prints a placeholder message and returns success.
 */
using System;
using System.Reflection.Emit;
using System.Runtime.CompilerServices;

using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;
using Rhino.UI.Controls;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestManageNativePtr : Command
  {
    public override string EnglishName => "TestManageNativePtr";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = Result.Success;

      GC.Collect();
      // This blocks until the finalizers queued by the collection above have finished.
      GC.WaitForPendingFinalizers();
      RhinoApp.WriteLine($"Under construction.");

      return rc;
    }
  }
}
