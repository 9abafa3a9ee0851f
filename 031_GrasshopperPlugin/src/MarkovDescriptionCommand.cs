/*
 * Exposes a Rhino command that runs Grasshopper's Markov chain description routine and converts
 * the boolean it returns into a success or failure command result.
 */
using System;

namespace GrasshopperPlugin
{
  public class MarkovDescriptionCommand : RMA.Rhino.MRhinoCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{4FB290C8-3630-484e-B98A-D914B1BC6EC3}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperMarkovChainDescription";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      bool rc = Grasshopper.Plugin.Commands.RunMarkovChainDescriptionCommand();
      return rc ? RMA.Rhino.IRhinoCommand.result.success : RMA.Rhino.IRhinoCommand.result.failure;
    }
  }
}
