/*
 * Registers a Rhino command that calls Grasshopper's SDK documentation routine and turns its
 * boolean result into a command result, with no undo record.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace GrasshopperPlugin
{
  [System.Runtime.InteropServices.Guid("121253CF-403D-4970-8675-1B51AB2D87F9")]
  [CommandStyle(Style.NotUndoable)]
  public class GrasshopperGetSDKDocumentationCommand : Command
  {
    public override string EnglishName
    {
      get { return "GrasshopperGetSDKDocumentation"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      bool success = Grasshopper.Plugin.Commands.Run_GrasshopperGetSDKDocumentation();
      // A false return reports Failure; this command never reports Cancel.
      return success ? Result.Success : Result.Failure;
    }
  }
}
