/*
 * Registers the plug-in's commands with the host, and each one hands its work to a static method
 * in Grasshopper.Plugin.Commands or GH_PluginUtil. For commands that check that result, the
 * method's bool outcome is turned into the host's success or failure result. The first command
 * uses the Rhino.Commands API and reads the run mode. The others use the older RMA.Rhino command
 * classes and give their identity through CommandUUID. Some commands also redraw or regenerate the
 * document, and this happens after the delegated call returns, so the refresh shows whatever that
 * call changed.
 */
using System;
using System.Runtime.InteropServices;

using RMA;

namespace GrasshopperPlugin
{
  /// <summary>
  /// This attribute supplies the command's fixed identity for the Rhino.Commands API, while the
  /// other commands return theirs from CommandUUID.
  /// </summary>
  [Guid("CCE47239-FFD5-40ba-A086-6924FF58DBF5")]
  public class GrasshopperCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "Grasshopper"; }
    }

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // Starts false so that an unrecognised run mode falls through to the Failure result after
      // the message is printed.
      bool rc = false;

      switch (mode)
      {
      case Rhino.Commands.RunMode.Interactive:
        // Interactive runs open the normal editor path, while scripted runs use a separate entry
        // point that suits calls from macros or scripts.
        rc = Grasshopper.Plugin.Commands.Run_Grasshopper();
        break;
      case Rhino.Commands.RunMode.Scripted:
        rc = Grasshopper.Plugin.Commands.Run_GrasshopperScripted();
        break;
      default:
        // Any other mode is only reported on the command line, and no Grasshopper code runs for
        // it.
        Rhino.RhinoApp.WriteLine(string.Format("Unknown command context mode: {0}", mode));
        break;
      }

      if (rc)
      {
        // Redraws only on success, and only when a document was supplied, so a null doc still
        // returns Success without a redraw.
        if (doc != null) doc.Views.Redraw();
        return Rhino.Commands.Result.Success;
      }
      return Rhino.Commands.Result.Failure;
    }
  }

  /// <summary>
  /// Follows the same pattern as every RMA.Rhino command below: a fixed identifier, an English
  /// name, and a one-call body whose bool result picks success or failure.
  /// </summary>
  public class GrasshopperFoldersCommand : RMA.Rhino.MRhinoCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{86C0C5E6-88AD-4c68-B884-D626E221111B}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperFolders";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      if (Grasshopper.Plugin.Commands.Run_GrasshopperFolders()) return RMA.Rhino.IRhinoCommand.result.success;
      return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  /// <summary>
  /// Derives from MRhinoTestCommand instead of MRhinoCommand but otherwise maps the delegated
  /// result exactly like the plain commands.
  /// </summary>
  public class GrasshopperSwarmCommand : RMA.Rhino.MRhinoTestCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{60ED5932-2348-4410-A17C-EE7115E14789}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperSwarm";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      bool rc = Grasshopper.Plugin.Commands.Run_GrasshopperSwarm();
      if (rc)
        return RMA.Rhino.IRhinoCommand.result.success;
      return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  public class GrasshopperAppStoreCommand : RMA.Rhino.MRhinoTestCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{8EF44C9A-4F1F-49ad-8263-9A44E2CF41A6}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperAppStore";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      bool rc = Grasshopper.Plugin.Commands.Run_GrasshopperAppStore();
      if (rc)
        return RMA.Rhino.IRhinoCommand.result.success;
      return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  public class GrasshopperDeveloperSettingsCommand : RMA.Rhino.MRhinoCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{ab2d2aea-b69b-4503-9afd-754ad1c600af}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperDeveloperSettings";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      if (Grasshopper.Plugin.Commands.Run_GrasshopperDeveloperSettings()) return RMA.Rhino.IRhinoCommand.result.success;
      return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  public class GrasshopperUnloadPluginCommand : RMA.Rhino.MRhinoCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{fc760140-ef99-42da-b2b4-2cdff7a4c8c4}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperUnloadPlugin";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      if (Grasshopper.Plugin.Commands.Run_GrasshopperUnloadPlugin())
      {
        // Regenerates the document only after a successful unload, and a failed unload leaves the
        // document untouched.
        context.m_doc.Regen();
        return RMA.Rhino.IRhinoCommand.result.success;
      }
      else
        return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  public class GrasshopperExportHelpCommand : RMA.Rhino.MRhinoCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{93F629A4-1459-4367-ADB0-80D7864136AB}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperExportHelp";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      if (Grasshopper.Plugin.Commands.Run_GrasshopperExportHelp())
        return RMA.Rhino.IRhinoCommand.result.success;
      else
        return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  public class GrasshopperGetSDKDocumentationCommand : RMA.Rhino.MRhinoCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{121253CF-403D-4970-8675-1B51AB2D87F9}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperGetSDKDocumentation";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      if (Grasshopper.Plugin.Commands.Run_GrasshopperGetSDKDocumentation())
        return RMA.Rhino.IRhinoCommand.result.success;
      else
        return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  public class GrasshopperBakeCommand : RMA.Rhino.MRhinoTestCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{E132F554-A8CF-41f4-A1FB-D9384184ABE0}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperBake";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      // Regenerates the document whether or not the bake succeeded, so views are refreshed in both
      // cases and only the returned result differs.
      if (Grasshopper.Plugin.Commands.Run_GrasshopperBake())
      {
        context.m_doc.Regen();
        return RMA.Rhino.IRhinoCommand.result.success;
      }
      context.m_doc.Regen();
      return RMA.Rhino.IRhinoCommand.result.failure;
    }
  }

  public class GrasshopperRegisterExtensionsCommand : RMA.Rhino.MRhinoTestCommand
  {
    public override Guid CommandUUID()
    {
      return new Guid("{010B784B-4CD5-43f5-A2F0-64606FE13F23}");
    }

    public override string EnglishCommandName()
    {
      return "GrasshopperRegisterExtensions";
    }

    public override RMA.Rhino.IRhinoCommand.result RunCommand(RMA.Rhino.IRhinoCommandContext context)
    {
      // The outcome of this call is not inspected, so the command reports success whenever the
      // call returns without throwing.
      Grasshopper.Plugin.GH_PluginUtil.RegisterGrasshopperExtensions();
      return RMA.Rhino.IRhinoCommand.result.success;
    }
  }
}
