/*
 * Exposes a Rhino command that asks Grasshopper to fetch its SDK documentation, holds no state,
 * and only turns the routine's boolean outcome into a Rhino command result.
 */
using System;

namespace GrasshopperPlugin
{
  public class DownloadSDKDocumentationCommand : RMA.Rhino.MRhinoCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{121253CF-403D-4970-8675-1B51AB2D87F9}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperGetSDKDocumentation";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      bool rc = Grasshopper.Plugin.Commands.RunDownloadSDKDocumentationCommand();
      return rc ? RMA.Rhino.IRhinoCommand.result.success : RMA.Rhino.IRhinoCommand.result.failure;
    }
  }
}
