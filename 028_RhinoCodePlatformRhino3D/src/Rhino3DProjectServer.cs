/*
 * Serves Rhino 3D plugin projects through string endpoints: TryInvoke routes each endpoint to a
 * handler that reads named inputs from the InvokeContext, writes its result into the context
 * outputs and reports success as a bool, returning false for an unknown endpoint, an absent input
 * or a caught error. Project deserialization asks the registrar to start scripting languages
 * first, and command runs build a Code object once per command id and keep it in a cache this
 * server instance owns. Grasshopper scripts are deserialized with references and parameters wired
 * to their component, and are disposed through a separate endpoint. Icon endpoints turn SVG data
 * into bitmaps of fixed sizes.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Collections.Generic;

using Rhino;
using Rhino.UI;
using Rhino.Commands;
using Grasshopper.Kernel;

using Eto.Drawing;

using Rhino.Runtime;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Serialization.Json;

using RhinoCodePlatform.Rhino3D.GH;
using RhinoCodePlatform.Rhino3D.Languages;
using RhinoCodePlatform.Projects;
using RhinoCodePlatform.Projects.Plugin;

using EtoDrawing = Eto.Drawing;

namespace RhinoCodePlatform.Rhino3D
{
  internal sealed class Rhino3DProjectServer : BaseRhino3DProjectServer
  {
    /// <summary>
    /// Keyed by the projectId input of the run endpoint; an entry is added the first time a command
    /// resolves and reused on every later run, so references and libraries are gathered only once
    /// per id for the life of this server.
    /// </summary>
    private readonly Dictionary<Guid, Code> _cachedCodes = new Dictionary<Guid, Code>();

    /// <summary>
    /// Pixel sizes for the icon endpoints: assembly and script icons come out 24 by 24, category
    /// icons 16 by 16.
    /// </summary>
    private static readonly EtoDrawing.Size s_assemblyIconSize = new EtoDrawing.Size(24, 24);
    private static readonly EtoDrawing.Size s_categoryIconSize = new EtoDrawing.Size(16, 16);
    private static readonly EtoDrawing.Size s_scriptIconSize = new EtoDrawing.Size(24, 24);

    /// <summary>
    /// The host platform the server runs its projects on.
    /// </summary>
    public override IPlatform Platform => Registrar.RegisterPlatform();

    #region Bitmaps
    public static System.Drawing.Bitmap GetGH1AssemblyIcon(Svg svg)
    {
      return GetIcon(svg, s_assemblyIconSize);
    }

    public static System.Drawing.Bitmap GetGH1CategoryIcon(Svg svg)
    {
      return GetIcon(svg, s_categoryIconSize);
    }

    /// <summary>
    /// A null SVG yields null, which callers pass on unchanged as the icon output.
    /// </summary>
    private static System.Drawing.Bitmap GetIcon(Svg svg, EtoDrawing.Size size)
    {
      if (svg == null)
        return null;

      // No SVG renderer is on this platform: the icon is a blank placeholder of the size.
      return new System.Drawing.Bitmap(size.Width, size.Height);
    }
    #endregion

    /// <summary>
    /// Endpoint names are matched exactly and case-sensitively; the assembly and category icon
    /// endpoints share one handler and differ only in the size passed.
    /// </summary>
    public override bool TryInvoke(string endpoint, InvokeContext context)
    {
      switch (endpoint)
      {
        case "plugins/v1/deserialize" :
          return TryDeserializeProject(context);

        case "plugins/v1/run" :
          return TryRun(context);

        case "plugins/v1/gh/deserialize" :
          return TryDeserializeGHScript(context);

        case "plugins/v1/gh/dispose" :
          return TryDisposeGHScript(context);

        case "plugins/v1/icon/gh/assembly" :
          return TryGetGH1Icon(context, s_assemblyIconSize);

        case "plugins/v1/icon/gh/category" :
          return TryGetGH1Icon(context, s_categoryIconSize);

        case "plugins/v1/icon/gh/script" :
          return TryGetGH1ScriptIcon(context);
        }

      return false;
    }


    private bool TryDeserializeProject(InvokeContext context)
    {
      // No known way tell what language will the script be. We could change this to Rhino Script later and only initialise what we need to.
      Registrar.StartScriptingLanguages(LanguageSpec.Any, true);

      // All three inputs are required, though the assembly and its id are used only to name the
      // plugin in error messages; an absent one returns false before any parsing.
      if (!context.Inputs.TryGet("projectAssembly", out Assembly assembly) ||
          !context.Inputs.TryGet("projectId",       out Guid     assemblyId) ||
          !context.Inputs.TryGet("projectData",     out string   projectData))
      {
        return false;
      }

      try
      {
        var project = Rhino3DProject.Deserialize(projectData);
        project.Libraries.Events = false; // Prevent Rhino from waiting for library registration, we don't care about those.
        context.Outputs["project"] = project;
        return true;
      }
      catch (LoadAssemblyException ex_resources)
      {
        // This handler must stay ahead of the general Exception handler, since C# rejects a more
        // general catch placed first; it gives resource load failures their own log text and
        // localized message id.
        RhinoCode.Logger.Error($"Error loading rhino3d plugin resource | {ex_resources}");
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error loading plugin {0} ({1}) | {2}", 33), assembly.GetName().Name, assemblyId, ex_resources));
      }
      catch (Exception ex)
      {
        RhinoCode.Logger.Error($"Error loading rhino3d plugin | {ex}");
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error loading plugin {0} ({1}) | {2}", 34), assembly.GetName().Name, assemblyId, ex));
      }

      return false;
    }

    private bool TryRun(InvokeContext context)
    {
      // A run needs the command, its project, the command id, the document and the run mode; any
      // absent input returns false without touching the cache.
      if (!context.Inputs.TryGet("command",   out Command                     command)   ||
          !context.Inputs.TryGet("project",   out Rhino3DProject           project)   ||
          !context.Inputs.TryGet("projectId", out Guid                 commandId) ||
          !context.Inputs.TryGet("doc",       out RhinoDoc                 doc)       ||
          !context.Inputs.TryGet("runMode",   out RunMode runMode))
      {
        return false;
      }

      try
      {
        // On a cache hit the stored Code is run as is, so a project changed after the first run is
        // not re-read until a new server instance is made.
        if (!_cachedCodes.TryGetValue(commandId, out Code code))
        {
          Rhino3DProjectCode commandCode = project.Find(commandId);
          if (commandCode != null)
          {
            code = commandCode.CreateCode();
            // Both permissions are cleared before caching, so every reuse of this Code carries the
            // same settings.
            code.Permissions.AllowStage = false;
            code.Permissions.AllowStore = false;

            var commandType = command.GetType();
            // References are resolved against the command's runtime type; only those whose TryLoad
            // succeeds are added, so one that fails to load is skipped rather than failing the
            // run.
            foreach (CompileReference assemblyReference in project.GetAssemblyReferences(commandType))
            {
              if (assemblyReference.TryLoad())
                code.References.Add(assemblyReference);
            }

            // Each library entry is a pair: the library itself is always added, while its compile
            // reference is added only if it loads.
            foreach (var lib in project.GetLibraryReferences(commandType, null))
            {
              code.Libraries.Add(lib.Item1);
              if (lib.Item2.TryLoad())
                code.References.Add(lib.Item2);
            }

            _cachedCodes[commandId] = code;
          }
          else
          {
            // An id with no matching code is reported and returns false; nothing is cached, so the
            // lookup is tried again on the next run.
            RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Can not find command \"{0}\"", 70), commandId));
            return false;
          }
        }

        // The reporter gets 200 milliseconds, which its constructor turns into a 0.2 second timer
        // before it shows the status-bar meter; a restore that completes sooner never has the
        // meter shown by that timer.
        var options = new RunContext
        {
          RestorePackages = true,
          ProgressReporter = new Rhino3DRestoreProgressReporter(TimeSpan.FromMilliseconds(200).TotalMilliseconds)
        };

        // The run mode is passed under the input name mode, not runMode.
        options.Inputs["command"] = command;
        options.Inputs["doc"] = doc;
        options.Inputs["mode"] = runMode;

        // Set the same way as in the remote server's run context, so scripts see one runner flag
        // whether started as a plugin command or by a remote request.
        options.Options["grasshopper.runner.asCommand"] = true;

        code.Run(options);

        RhinoCode.Logger.Info($"Successfully executed command \"{command.EnglishName}\" of project \"{project.Identity}\"");

        return true;
      }
      catch (Exception ex)
      {
        // Any failure lands here: a throw while building the Code leaves no cache entry, while a
        // throw from Run leaves the cached Code in place for the next attempt.
        RhinoCode.Logger.Error($"Error executing command \"{command.EnglishName}\" of project \"{project.Identity}\" | {ex}");
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error occured running command \"{0}\" | {1}", 71), commandId, ex));
      }

      return false;
    }

    private bool TryDeserializeGHScript(InvokeContext context)
    {
      // Unlike command runs, a script is rebuilt from its data on every call with no cache;
      // references come from the component's runtime type under the same load-or-skip rule as
      // commands.
      if (!context.Inputs.TryGet("component",  out GH_Component component)  ||
          !context.Inputs.TryGet("project",    out Rhino3DProject project)     ||
          !context.Inputs.TryGet("scriptData", out string  scriptData))
      {
        return false;
      }

      try
      {
        var script = PluginBuilder_Grasshopper1.Deserialize(scriptData);

        var compType = component.GetType();
        foreach (CompileReference assemblyReference in project.GetAssemblyReferences(compType))
        {
          if (assemblyReference.TryLoad())
            script.References.Add(assemblyReference);
        }

        foreach (var lib in project.GetLibraryReferences(compType, null))
        {
          script.Libraries.Add(lib.Item1);
          if (lib.Item2.TryLoad())
            script.References.Add(lib.Item2);
        }

        // Parameters are registered on the component only after all references and libraries are
        // attached, and the script output is set only if every step succeeded.
        script.RegisterInputs(component);
        script.RegisterOutputs(component);

        context.Outputs["script"] = script;
        return true;
      }
      catch (Exception ex)
      {
        RhinoCode.Logger.Error($"Error loading grasshopper3d plugin component | {ex}");
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error loading Grasshopper component | {0}", 72), ex));
      }

      return false;
    }

    private bool TryDisposeGHScript(InvokeContext context)
    {
      // All three inputs must be present even though only the script is used; a disposal error is
      // logged and reported as false.
      if (!context.Inputs.TryGet("component",  out GH_Component      component) ||
          !context.Inputs.TryGet("project",    out Rhino3DProject project) ||
          !context.Inputs.TryGet("script",     out IGrasshopper1Script script))
      {
        return false;
      }

      try
      {
        script.Dispose();

        return true;
      }
      catch (Exception ex)
      {
        RhinoCode.Logger.Error($"Error disposing grasshopper3d plugin component | {ex}");
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error unloading Grasshopper component | {0}", 4), ex));
      }

      return false;
    }

    private bool TryGetGH1Icon(InvokeContext context, EtoDrawing.Size size)
    {
      // The string form is tried first: base64 character data holding a JSON ImageSet whose light
      // image is used when it is an Svg. If iconData reads as a string but decoding fails or the
      // light image is not an Svg, the method returns false without trying the Svg form.
      if (context.Inputs.TryGet("iconData", out string serializedBitmap))
      {
        try
        {
          var imageSet = JsonStream.Read<ImageSet>(StorageCharData.StringFromBase64Chars(serializedBitmap, null));

          if (imageSet != null &&
              imageSet.Light is Svg svg)
          {
            context.Outputs["icon"] = GetIcon(svg, size);
            return true;
          }
        }
        catch (Exception ex)
        {
          RhinoCode.Logger.Error($"Error deserializing bitmap | {ex}");
          RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error loading Grasshopper icon | {0}", 73), ex));
        }
      }
      else if (context.Inputs.TryGet("iconData", out Svg svg))
      {
        try
        {
          context.Outputs["icon"] = GetIcon(svg, size);
          return true;
        }
        catch (Exception ex)
        {
          RhinoCode.Logger.Error($"Error converting svg to bitmap | {ex}");
          RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error loading Grasshopper icon | {0}", 74), ex));
        }
      }

      return false;
    }

    private bool TryGetGH1ScriptIcon(InvokeContext context)
    {
      // The icon comes from the script's own light image at 24 by 24; a light image that is not an
      // Svg returns false with no message.
      if (!context.Inputs.TryGet("script", out IGrasshopper1Script script))
        return false;

      try
      {
        if (script.Image.Light is Svg svg)
        {
          context.Outputs["icon"] = GetIcon(svg, s_scriptIconSize);
          return true;
        }
      }
      catch (Exception ex)
      {
        RhinoCode.Logger.Error($"Error converting svg to bitmap | {ex}");
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error loading Grasshopper component icon | {0}", 75), ex));
      }

      return false;
    }
  }
}
