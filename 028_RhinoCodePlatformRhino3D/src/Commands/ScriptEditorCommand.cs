/*
 * Starts every scripting language and waits until they are ready, then brings up the editor
 * window, reusing one that is already open. In scripted mode it also opens the script file the
 * user names.
 */
using System;
using System.IO;

using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Runtime.Code.Languages;
using Rhino.UI;

using RhinoCodeEditor;

namespace RhinoCodePlatform.Rhino3D.Commands
{
  /// <summary>
  /// Opens the script editor. The scripted form (-ScriptEditor) asks for a script file to open in
  /// it (Enter opens none).
  /// </summary>
  public sealed class ScriptEditorCommand : Command
  {
    public override string EnglishName => "ScriptEditor";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // With wait set, this returns only when the languages can build and run code, or after about
      // 30 seconds, so the script opened below can run.
      Registrar.StartScriptingLanguages(LanguageSpec.Any, true);

      string path = null;
      if (mode == RunMode.Scripted)
      {
        var rc = RhinoGet.GetString(Localization.LocalizeString("Script file to open", 76), true, ref path);
        // Result.Nothing means the prompt was answered with Enter and no text, so the command goes
        // on without opening a file. Cancel or any other result ends the command.
        if (rc != Result.Success && rc != Result.Nothing)
          return rc;
      }

      var rce = RCE.Open();
      if (string.IsNullOrEmpty(path))
        return Result.Success;

      // The editor is already open by this point, so a missing file still leaves the editor
      // showing and only returns Failure.
      if (!File.Exists(path))
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Script file \"{0}\" not found", 77), path);
        return Result.Failure;
      }

      try
      {
        rce.OpenCode(path);
        return Result.Success;
      }
      catch (Exception ex)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Error opening script \"{0}\" | {1}", 78), path, ex.Message);
        return Result.Failure;
      }
    }
  }
}
