/*
 * Forces a full .NET garbage collection, then blocks until pending finalizers have run, logging
 * each step. The Transparent style lets it run inside another command.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden | Style.Transparent)]
  public class TestDotNetGC : Command
  {
    public override string EnglishName => "TestDotNetGC";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      RhinoApp.WriteLine("Running .NET Garbage Collect ...");
      System.GC.Collect();
      RhinoApp.WriteLine("Waiting for pending finalizers ...");
      System.GC.WaitForPendingFinalizers();
      RhinoApp.WriteLine("... finished.");
      return Result.Success;
    }
  }
}
