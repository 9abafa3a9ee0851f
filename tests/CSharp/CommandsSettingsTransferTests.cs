/*
 * Exercises the settings commands end to end against the data folder of the host session: export
 * to a zip, import of chosen sections, refusal of foreign files, migration from an exported file
 * and a factory reset. Each test records the global settings values, files and backup folders
 * present beforehand and puts them back in a finally block, since the data folder and settings are
 * shared with the other tests of the collection. The backups the commands make are found as the
 * folders under the root folder that did not exist before the command ran.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Eto.Forms;
using Eto.Headless;
using Rhino;
using Rhino.ApplicationSettings;
using Xunit;

namespace Tests
{
  /// <summary>The settings tools of part 003: OptionsExport, OptionsImport, OptionsMigrate and Reset.</summary>
  [Collection("Host commands")]
  public class CommandsSettingsTransferTests
  {
    /// <summary>
    /// Each call creates a new, uniquely named folder under the temp path; the tests delete it
    /// recursively when done.
    /// </summary>
    static string NewFolder() => Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "h3-" + Path.GetRandomFileName())).FullName;

    [Fact]
    public void OptionsExportZipsTheSettingsAndOptionsImportRestoresOnlyTheChosenSection()
    {
      var folder = NewFolder();
      var data = FileSettings.GetDataFolder(true);
      var script = Path.Combine(data, "scripts", "h3-" + Path.GetRandomFileName() + ".py");
      var cache = Path.Combine(data, "ra_cache.txt");
      // Remembered so the finally block deletes the cache file only if this test created it.
      var hadCache = File.Exists(cache);
      var extrusions = GeneralSettings.UseExtrusions;
      var pickbox = ModelAidSettings.MousePickboxRadius;
      try
      {
        Directory.CreateDirectory(Path.GetDirectoryName(script));
        File.WriteAllText(script, "print('hi')");
        // A cache file must exist for the exclusion check below to mean anything.
        if (!hadCache) File.WriteAllText(cache, "licence cache");
        var file = Path.Combine(folder, "mine.rhsettings");
        using (var s = new CommandsTests.Session())
        {
          s.Run("-OptionsExport " + file);
          Assert.Contains("Command OptionsExport: Success", s.Text);
          using (var zip = ZipFile.OpenRead(file))
          {
            var names = zip.Entries.Select(e => e.FullName).ToList();
            Assert.Contains("legacy.ini", names);
            Assert.Contains("scripts/" + Path.GetFileName(script), names);
            // The licence cache is never exported.
            Assert.DoesNotContain(names, n => n.EndsWith("ra_cache.txt"));
          }

          // Both values change after the export so the import's effect shows: a pickbox of 5 is
          // set to 8, stays 8 after the General-only import and returns to 5 after ImportAll.
          GeneralSettings.UseExtrusions = !extrusions;
          ModelAidSettings.MousePickboxRadius = pickbox + 3;
          s.Run("-OptionsImport " + file + " General=Yes \"\"");
          Assert.Contains("Command OptionsImport: Success", s.Text);
          Assert.Equal(extrusions, GeneralSettings.UseExtrusions);
          // Modelling aids were not chosen: they keep the value set after the export.
          Assert.Equal(pickbox + 3, ModelAidSettings.MousePickboxRadius);

          // Here the option comes before the path, and importing every section brings the
          // modelling aids back too.
          s.Run("-OptionsImport ImportAll=Yes " + file);
          Assert.Equal(pickbox, ModelAidSettings.MousePickboxRadius);
        }
      }
      finally
      {
        GeneralSettings.UseExtrusions = extrusions;
        ModelAidSettings.MousePickboxRadius = pickbox;
        File.Delete(script);
        if (!hadCache) File.Delete(cache);
        Directory.Delete(folder, true);
      }
    }

    [Fact]
    public void OptionsImportRefusesFilesThatAreNoOptionsOrComeFromTheOtherPlatform()
    {
      var folder = NewFolder();
      try
      {
        var text = Path.Combine(folder, "notes.ini");
        // A plain INI-style text file, not a zip, stands for a file that is no options file.
        File.WriteAllText(text, "[Something]\nkey=value\n");
        var foreign = Path.Combine(folder, "mac.rhsettings");
        // A zip holding legacy.plist in place of legacy.ini is reported as exported on a different
        // operating system.
        using (var zip = ZipFile.Open(foreign, ZipArchiveMode.Create))
        using (var w = new StreamWriter(zip.CreateEntry("legacy.plist").Open()))
          w.Write("<plist/>");
        using (var s = new CommandsTests.Session())
        {
          s.Run("-OptionsImport " + text);
          Assert.Contains("Specified file is not a valid options file.", s.Text);
          s.Run("-OptionsImport " + foreign);
          Assert.Contains("exported on a different operating system", s.Text);
          // Splitting on the failure line yields one more piece than there are matches, so 3
          // pieces mean both imports failed.
          Assert.Equal(2, s.Text.Split(new[] { "Command OptionsImport: Failure" }, StringSplitOptions.None).Length - 1);
        }
      }
      finally { Directory.Delete(folder, true); }
    }

    [Fact]
    public void OptionsMigrateFromASettingsFileBacksUpTheDataFolderAndReplacesIt()
    {
      var folder = NewFolder();
      var data = FileSettings.GetDataFolder(true);
      var kept = Path.Combine(data, "scripts", "h3-" + Path.GetRandomFileName() + ".py");
      var later = Path.Combine(data, "scripts", "h3-" + Path.GetRandomFileName() + ".py");
      var root = FileSettings.GetRootFolder(true);
      // Snapshot of the folders under the root, so the backup the command makes is the single new
      // one.
      var before = Directory.GetDirectories(root).ToList();
      try
      {
        Directory.CreateDirectory(Path.GetDirectoryName(kept));
        File.WriteAllText(kept, "print('kept')");
        var file = Path.Combine(folder, "mine.rhsettings");
        using (var s = new CommandsTests.Session())
        {
          s.Run("-OptionsExport " + file);
          // Written after the export, so this file is not in the settings file and must end up
          // only in the backup.
          File.WriteAllText(later, "print('later')");
          s.Run("-OptionsMigrate Source=RhsFile \"\" RhsFilePath=" + file + " \"\"");
          Assert.Contains("Settings migrated successfully.", s.Text);
          Assert.Contains("Command OptionsMigrate: Success", s.Text);
        }
        // The data folder now holds what the file held; what came after the export is only in the backup.
        Assert.True(File.Exists(kept));
        Assert.False(File.Exists(later));
        var backup = Assert.Single(Directory.GetDirectories(root).Except(before));
        Assert.True(File.Exists(Path.Combine(backup, "scripts", Path.GetFileName(later))));
      }
      finally
      {
        // Cleared so the other tests run with settings write-out allowed.
        FileSettingsService.PreventSettingsWriteOut = false;
        foreach (var backup in Directory.GetDirectories(root).Except(before))
          Directory.Delete(backup, true);
        File.Delete(kept);
        File.Delete(later);
        // The migrated settings file brought a legacy.ini into the data folder; it is removed
        // here.
        File.Delete(Path.Combine(data, "legacy.ini"));
        Directory.Delete(folder, true);
      }
    }

    [Fact]
    public void ResetFactoryResetBacksUpAndClearsTheDataFolderKeepsTheLicenceCacheAndStopsSettingsWriteOut()
    {
      var data = FileSettings.GetDataFolder(true);
      var marker = Path.Combine(data, "h3-" + Path.GetRandomFileName() + ".xml");
      File.WriteAllText(marker, "<settings/>");
      var cache = Path.Combine(data, "ra_cache.txt");
      var hadCache = File.Exists(cache);
      if (!hadCache) File.WriteAllText(cache, "licence cache");
      var root = FileSettings.GetRootFolder(true);
      var before = Directory.GetDirectories(root).ToList();
      string restart = null;
      EventHandler<ShowingEventArgs> answer = (sender, e) =>
      {
        // With no widget the event is taken as a message, whose text is kept to check the restart
        // notice.
        if (e.Widget == null)
          restart = e.Text;
        else if (e.Widget is Rhino.UI.Forms.CommandDialog dialog)
        {
          // Ticks the factory-reset box and confirms, so the command runs its factory reset with
          // no one at the keyboard.
          dialog.Children.OfType<CheckBox>().Single(c => c.Text.StartsWith("Factory reset")).Checked = true;
          dialog.OkButton.PerformClick();
        }
      };
      HeadlessPlatform.Showing += answer;
      try
      {
        using (var s = new CommandsTests.Session())
        {
          s.Run("Reset");
          Assert.Contains("Command Reset: Success", s.Text);
        }
        Assert.Equal("You must restart Rhino to finish resetting", restart);
        Assert.False(File.Exists(marker));
        // The cache file survives the reset although the marker beside it is gone.
        Assert.True(File.Exists(cache));
        Assert.True(PersistentSettings.RhinoAppSettings.ResettingDontWrite);
        var backup = Assert.Single(Directory.GetDirectories(root).Except(before));
        Assert.Contains("_backup_", backup);
        Assert.True(File.Exists(Path.Combine(backup, Path.GetFileName(marker))));
      }
      finally
      {
        HeadlessPlatform.Showing -= answer;
        PersistentSettings.RhinoAppSettings.ResettingDontWrite = false;
        // Put the data folder back as it was for the other tests.
        foreach (var backup in Directory.GetDirectories(root).Except(before))
        {
          foreach (var file in Directory.GetFiles(backup, "*", SearchOption.AllDirectories))
          {
            // The path relative to the backup is found by cutting the backup path and its
            // separator: backup\scripts\a.py goes back to data\scripts\a.py.
            var target = Path.Combine(data, file.Substring(backup.Length + 1));
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            // Files already present in the data folder are not overwritten.
            if (!File.Exists(target)) File.Copy(file, target);
          }
          Directory.Delete(backup, true);
        }
        File.Delete(marker);
        if (!hadCache) File.Delete(cache);
      }
    }
  }
}
