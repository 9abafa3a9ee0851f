/*
 * Registers a Rhino test command that calls Grasshopper's process properties routine and converts
 * its true or false outcome into a command success or failure, keeping no state.
 */
using System;
using RMA.Rhino;

namespace GrasshopperPlugin
{
  public class GrasshopperProcessPropertiesCommand : MRhinoTestCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{1DF04E9D-E627-4c43-9E51-B3E14C19172A}");
    }

    public override string EnglishCommandName()
    { return "GrasshopperProcessProperties"; }

    public override IRhinoCommand.result RunCommand(IRhinoCommandContext context)
    {
      bool success = Grasshopper.Plugin.Commands.RunGrasshopperProcessPropertiesCommand();
      return (success) ? IRhinoCommand.result.success : IRhinoCommand.result.failure;
    }
  }
}
