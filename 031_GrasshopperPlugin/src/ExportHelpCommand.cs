/*
 * Exposes a Rhino command that runs Grasshopper's help export routine, reporting success when it
 * returns true and failure otherwise, with no state of its own.
 */
using System;

namespace GrasshopperPlugin
{
  public class ExportHelpCommand : RMA.Rhino.MRhinoCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{93F629A4-1459-4367-ADB0-80D7864136AB}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperExportHelp";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      bool rc = Grasshopper.Plugin.Commands.RunExportHelpCommand();
      return rc ? RMA.Rhino.IRhinoCommand.result.success : RMA.Rhino.IRhinoCommand.result.failure;
    }
  }
}
