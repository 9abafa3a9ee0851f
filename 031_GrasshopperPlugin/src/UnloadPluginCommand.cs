/*
 * Exposes a Rhino command that runs Grasshopper's plug-in unload routine and reports its boolean
 * outcome as a command success or failure.
 */
using System;

namespace GrasshopperPlugin
{
  public class UnloadPluginCommand : RMA.Rhino.MRhinoCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{fc760140-ef99-42da-b2b4-2cdff7a4c8c4}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperUnloadPlugin";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      if (Grasshopper.Plugin.Commands.RunUnloadPluginCommand())
      {
        // The document is regenerated only after a successful unload; failure leaves it untouched.
        context.m_doc.Regen();
        return RMA.Rhino.IRhinoCommand.result.success;
      }
      else
      {
        return RMA.Rhino.IRhinoCommand.result.failure;
      }
    }
  }
}
