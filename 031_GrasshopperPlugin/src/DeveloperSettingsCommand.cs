/*
 * Exposes a Rhino command that passes all work to Grasshopper's developer settings routine and
 * maps its true or false outcome onto a success or failure command result.
 */
using System;

namespace GrasshopperPlugin
{
  public class DeveloperSettingsCommand : RMA.Rhino.MRhinoCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{ab2d2aea-b69b-4503-9afd-754ad1c600af}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperDeveloperSettings";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      bool rc = Grasshopper.Plugin.Commands.RunDeveloperSettingsCommand();
      return rc ? RMA.Rhino.IRhinoCommand.result.success : RMA.Rhino.IRhinoCommand.result.failure;
    }
  }
}
