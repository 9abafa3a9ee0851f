/*
 * Looks up static switches of the script editor and the script runtime by reflection and shows
 * them as command-line toggles. The prompt also has three action options: print statistics, reset
 * statistics, and dump state. If any required member is missing, the command fails before
 * prompting. The prompt loops until it stops returning an option. All toggles are then written
 * back together, but only if the prompt ended with Enter or a successful command result. The
 * Python and C# toggles each drive two properties at once, detailed docs and native popups.
 */
using System;
using System.Linq;
using System.Reflection;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestScriptEditorNativePopupsCommand : Command
  {
    public override string EnglishName => "TestScriptEditorNativePopups";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Type editorType = FindType("Ed.Eto", "Ed.Eto.Ed");
      Type codeType = FindType("Rhino.Runtime.Code", "Rhino.Runtime.Code.RhinoCode");

      PropertyInfo detailedPy = codeType?.GetProperty("DetailedEditorDocsPython", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo detailedCs = codeType?.GetProperty("DetailedEditorDocsCSharp", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo beforeTyping = codeType?.GetProperty("CompleteBeforeTyping", BindingFlags.Public | BindingFlags.Static);
      // This switch is optional: it is left out of the required check, and its toggle is offered
      // only when it exists.
      PropertyInfo allKeywords = codeType?.GetProperty("CompleteFittingKeywords", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo pythonNative = editorType?.GetProperty("NativePopupsPython", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo csharpNative = editorType?.GetProperty("NativePopupsCSharp", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo signatureBelow = editorType?.GetProperty("NativePopupsSignatureBelow", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo signatureDocs = editorType?.GetProperty("NativePopupsSignatureDocs", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo filterStrict = editorType?.GetProperty("StrictCompletionFilterDefault", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo statistics = editorType?.GetProperty("NativePopupsStatistics", BindingFlags.Public | BindingFlags.Static);
      MethodInfo resetStatistics = editorType?.GetMethod("ResetNativePopupsStatistics", BindingFlags.Public | BindingFlags.Static);
      PropertyInfo dump = editorType?.GetProperty("NativePopupsState", BindingFlags.Public | BindingFlags.Static);

      // Every member looked up above is required except allKeywords.
      if (detailedPy == null || detailedCs == null || beforeTyping == null || pythonNative == null || csharpNative == null ||
          signatureBelow == null || signatureDocs == null || filterStrict == null || statistics == null || resetStatistics == null || dump == null)
      {
        RhinoApp.WriteLine("Script editor native popup switches were not found. This build does not have native script editor popups.");
        return Result.Failure;
      }

      // OptionToggle takes the initial value and then the off and on labels, so true maps to the
      // second label: Native, Below, Expanded, Strict, All, Fitting.
      var optionPython = new OptionToggle((bool)pythonNative.GetValue(null), "Monaco", "Native");
      var optionCSharp = new OptionToggle((bool)csharpNative.GetValue(null), "Monaco", "Native");
      var optionSignature = new OptionToggle((bool)signatureBelow.GetValue(null), "Above", "Below");
      var optionSignatureDocs = new OptionToggle((bool)signatureDocs.GetValue(null), "Collapsed", "Expanded");
      var optionFilter = new OptionToggle((bool)filterStrict.GetValue(null), "Fuzzy", "Strict");
      var optionTyping = new OptionToggle((bool)beforeTyping.GetValue(null), "Likely", "All");
      var optionKeywords = new OptionToggle(allKeywords != null && (bool)allKeywords.GetValue(null), "All", "Fitting");

      GetOption go = new GetOption();
      go.SetCommandPrompt("Script editor completion");
      go.AcceptNothing(true);
      go.AddOptionToggle("PyPopups", ref optionPython);
      go.AddOptionToggle("CsPopups", ref optionCSharp);
      go.AddOptionToggle("Signature", ref optionSignature);
      go.AddOptionToggle("SignatureDocs", ref optionSignatureDocs);
      go.AddOptionToggle("Filter", ref optionFilter);
      go.AddOptionToggle("BeforeTyping", ref optionTyping);
      if (allKeywords != null)
        go.AddOptionToggle("Keywords", ref optionKeywords);
      // AddOption returns the option's index, which the loop compares with go.Option().Index.
      // Toggle options flip themselves inside GetOption and match none of these branches.
      int statsIndex = go.AddOption("Statistics");
      int resetIndex = go.AddOption("ResetStatistics");
      int dumpIndex = go.AddOption("Dump");

      // Each pass re-prompts after an option. Any other result ends the loop, such as Enter
      // (Nothing) or Escape (Cancel).
      while (true)
      {
        GetResult get = go.Get();
        if (get != GetResult.Option)
          break;
        int index = go.Option().Index;
        if (index == statsIndex)
          RhinoApp.WriteLine((string)statistics.GetValue(null));
        else if (index == resetIndex)
          resetStatistics.Invoke(null, null);
        else if (index == dumpIndex)
          DumpNativePopups((string)dump.GetValue(null));
      }

      // Nothing is written unless the prompt ended successfully (Enter ends it so), so cancelling
      // keeps the previous values.
      if (go.Result() != GetResult.Nothing && go.CommandResult() != Result.Success)
        return go.CommandResult();

      // Each language's toggle sets both its detailed-docs switch and its native-popups switch, so
      // the two always end up equal.
      detailedPy.SetValue(null, optionPython.CurrentValue);
      detailedCs.SetValue(null, optionCSharp.CurrentValue);
      pythonNative.SetValue(null, optionPython.CurrentValue);
      csharpNative.SetValue(null, optionCSharp.CurrentValue);
      signatureBelow.SetValue(null, optionSignature.CurrentValue);
      signatureDocs.SetValue(null, optionSignatureDocs.CurrentValue);
      filterStrict.SetValue(null, optionFilter.CurrentValue);
      beforeTyping.SetValue(null, optionTyping.CurrentValue);
      allKeywords?.SetValue(null, optionKeywords.CurrentValue);

      // Echoes every chosen value as words, in the same order as the writes above.
      RhinoApp.WriteLine($"Script editor python popups: {(optionPython.CurrentValue ? "native windows" : "monaco")}, C# popups: {(optionCSharp.CurrentValue ? "native windows" : "monaco")}, signature help: {(optionSignature.CurrentValue ? "below the line" : "above the line")}, {(optionSignatureDocs.CurrentValue ? "docs expanded" : "docs collapsed")}, completion filter: {(optionFilter.CurrentValue ? "strict" : "fuzzy")}, before typing: {(optionTyping.CurrentValue ? "everything" : "likely values only")}, keywords: {(optionKeywords.CurrentValue ? "only those that fit" : "all")}.");
      return Result.Success;
    }

    /// <summary>
    /// Prints the text and also overwrites a fixed-name file in the user's temp folder. IO and
    /// access errors are reported on the command line instead of being thrown.
    /// </summary>
    private static void DumpNativePopups(string text)
    {
      RhinoApp.WriteLine(text);
      string temp = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ScriptEditorNativePopups.txt");
      try
      {
        System.IO.File.WriteAllText(temp, text);
        RhinoApp.WriteLine($"Written to {temp}");
      }
      catch (Exception ex) when (ex is System.IO.IOException || ex is UnauthorizedAccessException)
      {
        RhinoApp.WriteLine($"Could not write {temp}: {ex.Message}");
      }
    }

    /// <summary>
    /// Searches the already-loaded assemblies by simple name first and only then tries
    /// Assembly.Load. A missing file gives null; other load exceptions propagate. GetType returns
    /// null when the type is absent.
    /// </summary>
    private static Type FindType(string assemblyName, string typeName)
    {
      Assembly assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == assemblyName);
      if (assembly == null)
      {
        try
        {
          assembly = Assembly.Load(assemblyName);
        }
        catch (System.IO.FileNotFoundException)
        {
          return null;
        }
      }
      return assembly.GetType(typeName);
    }
  }
}
