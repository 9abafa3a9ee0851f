/*
 * Runs Grasshopper's bake routine as a Rhino test command, regenerates the command's document, and
 * reports the routine's boolean outcome as success or failure.
 */
using System;
using RMA.Rhino;

namespace GrasshopperPlugin
{
  public class InternalBakeCommand : MRhinoTestCommand
  {
    public override System.Guid CommandUUID()
    {
      return new Guid("{E132F554-A8CF-41f4-A1FB-D9384184ABE0}");
    }

    public override string EnglishCommandName()
    { return "GrasshopperBake"; }

    public override IRhinoCommand.result RunCommand(IRhinoCommandContext context)
    {
      if (Grasshopper.Plugin.Commands.RunBakeCommand())
      {
        context.m_doc.Regen();
        return IRhinoCommand.result.success;
      }
      else
      {
        // Regen runs on failure too, so the document is refreshed either way.
        context.m_doc.Regen();
        return IRhinoCommand.result.failure;
      }
    }
  }
}
