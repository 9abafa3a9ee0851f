/*
 * Loads plug-ins carried over from a previous Rhino installation. A native call fills three
 * parallel arrays of ids, names and paths. The names are shown in a checklist with every entry
 * pre-checked, and each plug-in the user leaves checked is loaded from the path at the same index.
 * If the native call returns zero, the user is told there is nothing to migrate and the command
 * still succeeds.
 */
#pragma warning disable 1591
using System;
using Rhino;
using Rhino.Commands;
using Rhino.PlugIns;
using Rhino.Runtime.InteropWrappers;

namespace Commands.Commands
{
  /// <summary>
  /// Migrate plugins from a previous Rhino installation.
  /// </summary>
  public class MigratePlugInsCommand : Command
  {
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("MigratePlugIns");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The native wrappers must outlive the pointers handed to the native call, so all work that
      // reads them stays inside these using blocks.
      using (var guids = new SimpleArrayGuid())
      using (var names = new ClassArrayString())
      using (var paths = new ClassArrayString())
      {
        IntPtr pGuids = guids.NonConstPointer();
        IntPtr pNames = names.NonConstPointer();
        IntPtr pPaths = paths.NonConstPointer();
        // A zero return is treated as "nothing to migrate"; interactive runs get a dialog,
        // scripted runs a command-line message.
        if (0 == UnsafeNativeMethods.RHC_GetMigrationPlugins(pGuids, pNames, pPaths))
        {
          if (mode == RunMode.Interactive)
            Rhino.UI.Dialogs.ShowMessage(Rhino.UI.Localization.LocalizeString("No plug-ins found to migrate from previous Rhino version", 1268), Rhino.UI.Localization.LocalizeString("Migrate Plug-ins", 1269));
          else
            RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("No plug-ins found to migrate from previous Rhino version", 1270));
          return Result.Success;
        }

        var migrationPlugIns = names.ToArray();
        var items = new bool[migrationPlugIns.Length];
        for (var i = 0; i < items.Length; i++)
          items[i] = true;
        // A null result means the dialog was dismissed, which cancels the command without loading
        // anything.
        bool[] checkboxes = Rhino.UI.Dialogs.ShowCheckListBox(Rhino.UI.Localization.LocalizeString("Migrate Plug-ins", 1271), Rhino.UI.Localization.LocalizeString("Select plug-ins to migrate", 1272), migrationPlugIns, items);
        if (checkboxes == null)
          return Result.Cancel;

        var migrationPlugInPaths = paths.ToArray();
        // Index i in the checkbox array, the names and the paths all refer to the same plug-in, so
        // the arrays must stay in matching order.
        for (var i = 0; i < checkboxes.Length; i++)
        {
          if (checkboxes[i])
          {
            Guid ignored;
            // The returned plug-in id is not used, and a failed load does not stop the loop or
            // change the Success result.
            PlugIn.LoadPlugIn(migrationPlugInPaths[i], out ignored);
          }
        }
      }
      return Result.Success;
    }
  }
}
#pragma warning restore 1591
