/*
 * Exports Rhino's settings into a zip archive with the settings-file extension, taking the target
 * path from a save dialog when interactive or from a typed string when scripted. Building
 * OptionsExportViewModel scans the top-level entries of the data folder once and passes them
 * through each bundle in list order; bundles that match exclusively remove the entries they take,
 * so later bundles never see them. Checked bundles turn their matches into copy instructions.
 * CreateRhinoSettingsFile then clones the data folder into a fixed temp folder, copies and
 * resolves each instruction there, sorts them by kind and path, and writes them to the archive
 * under paths relative to that temp folder. Files from outside the data folder are read in place
 * and stored flat under "external/".
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.RegularExpressions;

namespace Commands.Commands.TestCommands
{
  /// <summary>
  /// Marked hidden and script-runner; RunCommand handles the interactive and the scripted run mode
  /// separately below.
  /// </summary>
  [CommandStyle(Style.Hidden | Style.ScriptRunner)]
  public sealed class TestOptionsExport : Command
  {
    public override string EnglishName => "TestOptionsExport";

    /// <summary>
    /// Used both for the save dialog filter and for the default file name built by
    /// TransferSettingsUtilities.
    /// </summary>
    static string Rhs => TransferSettingsUtilities.RhinoSettingFileExtension;

    /// <summary>
    /// Returns Cancel when no path is given or nothing is selected for export, Failure when writing
    /// the archive throws, and Success otherwise.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
    {
      // root has no trailing separator, so replacing it with the temp folder path in
      // ResolveInstruction and AddFileToZip yields paths that line up with the clone.
      string root = TransferSettingsUtilities.CleanedDataDirectory;

      // Building the view model scans the data folder right away, so the instructions gathered
      // later reflect the folder as it is at this moment.
      OptionsExportViewModel vm = new OptionsExportViewModel();

      if (runMode == RunMode.Interactive)
      {
        // The filter has the form "description|pattern", e.g. "Rhino Options
        // (*.rhsettings)|*.rhsettings".
        string filter = $"Rhino Options (*{Rhs})|*{Rhs}";
        // The dialog opens on the previous path, which by default is the Desktop plus a name such
        // as "Settings_<major>_win.rhsettings".
        SaveFileDialog dialog = new SaveFileDialog
        {
          FileName = Path.GetFileName(vm.PreviousFilePath),
          InitialDirectory = Path.GetDirectoryName(vm.PreviousFilePath),
          Filter = filter
        };
        // Dismissing the dialog returns before the temp folder is touched.
        if (!dialog.ShowSaveDialog()) return Result.Cancel;
        vm.PreviousFilePath = dialog.FileName;
      }
      else
      {
        // Scripted mode reads a literal string, so a path with spaces is taken whole; any result
        // other than a string, such as Enter with nothing typed, cancels.
        GetString getString = new GetString();
        getString.AcceptNothing(true);
        getString.AcceptString(true);
        getString.AcceptEnterWhenDone(true);
        getString.SetCommandPrompt("Filepath");
        if ((getString.GetLiteralString()) != Rhino.Input.GetResult.String)
        {
          return Result.Cancel;
        }
        vm.PreviousFilePath = getString.StringResult();
      }

      // Covers an empty dialog file name or an empty typed string.
      if (string.IsNullOrEmpty(vm.PreviousFilePath))
        return Result.Cancel;

      try
      {
        // Failures here and in the create step are ignored; CreateRhinoSettingsFile deletes and
        // rebuilds the same folder again before it is used.
        Directory.Delete(TransferSettingsUtilities.TempSupportFolder, true);
      }
      catch { }

      try
      {
        Directory.CreateDirectory(TransferSettingsUtilities.TempSupportFolder);
      }
      catch { }

      // Only checked bundles that are shown in the UI contribute; a bundle with children
      // contributes its checked children instead of itself.
      List<ICopyInstruction> instructions = vm.GetCopyInstructions();

      // With nothing selected or nothing matched, no file is written.
      if (!instructions.Any()) return Result.Cancel;

      if (!CreateRhinoSettingsFile(vm.PreviousFilePath, instructions, root))
      {
        RhinoApp.WriteLine("Export Settings Failed");
        return Result.Failure;
      }

      RhinoApp.WriteLine($"Exported settings successfully to {vm.PreviousFilePath}");
      return Result.Success;
    }

    /// <summary>
    /// ZipFile.Open in Create mode fails when the file already exists, which is why an existing
    /// file is deleted first. Any exception is caught, written to the command line, and reported as
    /// false.
    /// </summary>
    private static bool CreateRhinoSettingsFile(string filePath, List<ICopyInstruction> instructions, string root)
    {
      try
      {
        if (File.Exists(filePath))
          File.Delete(filePath);

        string temp = TransferSettingsUtilities.TempSupportFolder;
        TransferSettingsUtilities.TryDeleteDirectory(temp, out _);
        // The temp folder becomes a full clone of the data folder, minus ignored names, so content
        // rewrites done in Resolve touch only the copies and never the live settings.
        TransferSettingsUtilities.CloneDirectories(TransferSettingsUtilities.CleanedDataDirectory, temp);

        using (ZipArchive zip = ZipFile.Open(filePath, ZipArchiveMode.Create))
        {
          // Distinct sources can map to the same zip entry (for instance two options that share a file).
          // Track what's been added and skip collisions; core settings are written before external files.
          ZipRecord record = new ZipRecord(zip);

          // All instructions are resolved before sorting; a directory expands into one instruction
          // per file, each copied into the temp folder first.
          List<ICopyInstruction> resolved = new List<ICopyInstruction>();
          foreach (ICopyInstruction instruction in instructions)
          {
            resolved.AddRange(ResolveInstructions(instruction, root, temp));
          }

          // After sorting, content-replacing instructions come first, then plain copies, then
          // external files. Because AddFileToZip keeps the first entry for a name, that order
          // decides which file wins a collision.
          resolved.Sort(new OrderInstructions());
          foreach (ICopyInstruction instruction in resolved)
          {
            AddFileToZip(record, instruction, root, temp);
          }
        }

        return true;
      }
      catch (Exception e)
      {
        RhinoApp.WriteLine($"TestOptionsExport: {e}");
        return false;
      }
    }

    /// <summary>
    /// A file gives one instruction, a directory gives one per file at any depth, and a path that
    /// is neither gives an empty list. Files found inside a directory get a new instruction type
    /// chosen here, not the type of the instruction that named the directory.
    /// </summary>
    private static List<ICopyInstruction> ResolveInstructions(ICopyInstruction instruction, string root, string temp)
    {
      List<ICopyInstruction> instructions = new List<ICopyInstruction>();
      string path = instruction.Path;

      if (File.Exists(path))
      {
        instructions.Add(ResolveInstruction(instruction, root, temp));
      }
      else if (Directory.Exists(path))
      {
        foreach (string file in Directory.EnumerateFiles(path, "*.*", SearchOption.AllDirectories))
        {
          // A .rui file counts as external unless it lies under the data folder's UI folder or
          // directly in a folder named imported_rui_files. For example, <data>\scripts\my.rui
          // becomes an ExternalFileCopy stored as "external/my.rui", while <data>\UI\default.rui
          // stays a SimpleCopy.
          bool isUserRui =
            file.EndsWith(".rui") &&
            !file.StartsWith(Path.Combine(TransferSettingsUtilities.CleanedDataDirectory, "UI")) &&
            !(Path.GetDirectoryName(file) ?? string.Empty).EndsWith("imported_rui_files");

          ICopyInstruction newInstruction;
          if (isUserRui)
          {
            newInstruction = new ExternalFileCopy(file);
          }
          else
          {
            newInstruction = new SimpleCopy(file);
          }

          instructions.Add(ResolveInstruction(newInstruction, root, temp));
        }
      }
      return instructions;
    }

    /// <summary>
    /// Every occurrence of root in the path is replaced with temp; a path outside root comes back
    /// unchanged. A failed copy is only logged, and the instruction is still returned, resolved and
    /// later added to the archive.
    /// </summary>
    private static ICopyInstruction ResolveInstruction(ICopyInstruction instruction, string root, string temp)
    {
      string newFile = instruction.Path.Replace(root, temp);
      if (!(instruction is ExternalFileCopy))
      {
        // ExternalFileCopy's files will be replaced on the user's machine and won't be able to be read yet
        if (!TransferSettingsUtilities.ForceCopy(instruction.Path, newFile, out _))
        {
          RhinoApp.WriteLine($"Could not add {instruction.Path} to settings file");
        }
      }
      // Resolve always receives the temp-side path, so CopyWithContentsReplace rewrites the copy
      // rather than the source.
      instruction.Resolve(newFile);
      return instruction;
    }

    private static void AddFileToZip(ZipRecord zip, ICopyInstruction instruction, string root, string temp)
    {
      string newFile = instruction.Path.Replace(root, temp);
      string relativeZipPath = newFile;
      if (instruction is ExternalFileCopy)
      {
        relativeZipPath = Path.Combine("external", Path.GetFileName(newFile));
      }
      // Removes every occurrence of temp, not only a leading one; zip entry names use forward
      // slashes.
      relativeZipPath = relativeZipPath.Replace(temp, "").Replace("\\", "/");

      // A path equal to the temp folder itself leaves nothing to name an entry with.
      if (string.IsNullOrEmpty(relativeZipPath))
        return;

      // Entry names are kept relative by dropping a leading slash left over from the prefix
      // removal.
      if (relativeZipPath[0] == '/')
        relativeZipPath = relativeZipPath.Substring(1);

      // The first instruction to claim a name wins; later ones with the same name are skipped
      // silently.
      if (zip.ContainsEntry(relativeZipPath))
        return;

      zip.AddedFiles.Add(relativeZipPath);
      // For an ExternalFileCopy, newFile is still the original path outside the data folder, so
      // the file is read from where it lives; all other instructions are read from the temp copy.
      zip.Archive.CreateEntryFromFile(newFile, relativeZipPath);
    }

    /// <summary>
    /// Pairs the open archive with the set of entry names written so far. The set uses the default
    /// comparer, so names that differ only in case are treated as distinct.
    /// </summary>
    private class ZipRecord
    {
      public ZipArchive Archive { get; private set; }
      public HashSet<string> AddedFiles { get; private set; }

      public ZipRecord(ZipArchive archive)
      {
        Archive = archive;
        AddedFiles = new HashSet<string>();
      }

      internal bool ContainsEntry(string relPath)
      {
        // An empty name reports as present, so callers skip it.
        if (string.IsNullOrEmpty(relPath)) return true;
        return AddedFiles.Contains(relPath);
      }
    }

    private class OrderInstructions : IComparer<ICopyInstruction>
    {
      public int Compare(ICopyInstruction x, ICopyInstruction y)
      {
        // A null on either side compares as equal, leaving its position to the sort.
        if (x == null || y == null) return 0;

        int rank = Rank(x).CompareTo(Rank(y));
        // Ties within a rank are ordered by ordinal path comparison, which makes the entry order
        // stable from one run to the next.
        return rank != 0 ? rank : string.CompareOrdinal(x.Path, y.Path);
      }

      /// <summary>
      /// Rank 0 covers CopyWithContentsReplace and any other instruction type.
      /// </summary>
      private static int Rank(ICopyInstruction instruction)
      {
        if (instruction is ExternalFileCopy) return 2;
        if (instruction is SimpleCopy) return 1;
        return 0;
      }
    }

    /// <summary>
    /// The copying is done in ResolveInstruction, so Resolve has nothing left to do and always
    /// returns true.
    /// </summary>
    internal struct SimpleCopy : ICopyInstruction
    {
      public SimpleCopy(string path)
      {
        Path = path;
      }

      public string Path { get; private set; }

      public bool Resolve(string a)
      {
        return true;
      }
    }
    /// <summary>
    /// Resolve reads the whole file at the given path, applies each pair in list order with ordinal
    /// string replacement, and writes the text back. Later pairs see the output of earlier ones. A
    /// missing or locked file throws, and that exception fails the whole export in
    /// CreateRhinoSettingsFile.
    /// </summary>
    internal struct CopyWithContentsReplace : ICopyInstruction
    {
      public CopyWithContentsReplace(string path, List<KeyValuePair<string, string>> replacements)
      {
        Path = path;
        Replacements = replacements;
      }

      public string Path { get; private set; }
      public List<KeyValuePair<string, string>> Replacements { get; private set; }

      public bool Resolve(string path)
      {
        string text = File.ReadAllText(path);
        foreach (KeyValuePair<string, string> replacement in Replacements)
        {
          string find = replacement.Key;
          string rep = replacement.Value;

          text = text.Replace(find, rep);
        }

        File.WriteAllText(path, text);
        return true;
      }
    }

    /// <summary>
    /// Marks a file that is stored flat under "external/" by file name only. It is sorted last and
    /// is never copied into the temp folder.
    /// </summary>
    internal struct ExternalFileCopy : ICopyInstruction
    {
      public ExternalFileCopy(string path)
      {
        Path = path;
      }

      public string Path { get; private set; }

      public bool Resolve(string a)
      {
        return true;
      }
    }

    /// <summary>
    /// Holds the option bundles, a log of scan errors, and the export path. The order in which
    /// bundles are added matters, because InitData resolves them against one shared entry list and
    /// exclusive bundles remove what they match.
    /// </summary>
    internal class OptionsExportViewModel
    {
      public List<OptionBundle> Options { get; private set; }

      public List<string> Log { get; private set; }

      public string PreviousFilePath { get; set; }

      public OptionsExportViewModel()
      {
        Options = new List<OptionBundle>();
        Log = new List<string>();

        // The default is the Desktop folder plus the default settings file name.
        PreviousFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), TransferSettingsUtilities.DefaultRhinoSettingsFileName);

        {
          // Resolved first and exclusive, so its names are taken out of the shared list before any
          // other bundle looks at it. InitData then drops this bundle from Options because
          // ExcludeFromUI is set, so nothing it matched is exported.
          PathOptionBundle bundle = new PathOptionBundle("Ignore", "Items that are never copied", false,
                                   "License Manager", ".DS_Store", "ra_cache.txt", "keypairs", "proxy.txt", "EBWebView");
          bundle.ExcludeFromUI = true;
          bundle.ExclusiveMatch = true;
          Options.Add(bundle);
        }
        {
          // Matches the top-level "Plug-ins" entry. For each entry inside it, a child is created
          // whose Name is the pattern "([\s\S]+) \([\w-]+\)"; for example, a folder "Foo (ab-12)"
          // gives a child named "Foo". The child's "**" pattern accepts any path.
          PathOptionBundle bundle = new PathOptionBundle("Plug-ins", "Plug-ins not installed via YAK", true,
            "Plug-ins", () => new PathOptionBundle(@"([\s\S]+) \([\w-]+\)", "An installed plug-in and all of its data", true, "**"))
          {
            ExclusiveMatch = true,
            PathLimt = 1
          };

          Options.Add(bundle);
        }
        // Not exclusive, so the UI entry it matches stays in the list for the bundles that follow.
        Options.Add(
          new PathOptionBundle("Toolbars", "default.rui and any other internal RUIs in the default scheme", true,
                               "UI", @"settings/Scheme__Default/[\w.-_]+_([\w-]+).xml"));
        {
          PathOptionBundle bundle = new PathOptionBundle("Scripts", "Saved scripts", true, "scripts");
          bundle.ExclusiveMatch = true;
          Options.Add(bundle);
        }
        // Matches the top-level settings folder. Each child's Name captures the text after
        // "settings-Scheme__", so "settings-Scheme__Default.xml" gives a child named "Default".
        Options.Add(new PathOptionBundle("Schemes", "Schemes", true, "settings",
                    () => new PathOptionBundle(@"settings-Scheme__([\w_-]+).xml", "A scheme", true, "Scheme__**", "**-Scheme__**.xml")));
        // The next bundles fill TruePaths or Children themselves instead of relying on the
        // patterns.
        Options.Add(new WindowLayoutBundle());
        Options.Add(new CustomToolbarsOptionBundle());
        Options.Add(
          new PathOptionBundle("Imported RUI Files", "Toolbars extracted from a .rhc file", true, "imported_rui_files", "settings/**/imported_rui_files"));
        Options.Add(new CustomColors());

        // Runs only after every bundle exists, since it walks Options in order.
        InitData();
      }

      /// <summary>
      /// Lists the top-level entries once and passes the same list by reference through each
      /// PathOptionBundle. If an exception stops the scan, the message goes to Log and the
      /// remaining bundles keep what they had; any bundle with ExcludeFromUI set that is left in
      /// Options is still skipped by GetCopyInstructions.
      /// </summary>
      private void InitData()
      {
        string root = TransferSettingsUtilities.CleanedDataDirectory;
        if (!Directory.Exists(root))
          return;

        try
        {
          List<string> entries = Directory.EnumerateFileSystemEntries(root).ToList();

          // The index advances only when no bundle is removed, so removal does not skip the next
          // bundle.
          for (int ii = 0; ii < Options.Count;)
          {
            OptionBundle option = Options[ii];
            if (option is PathOptionBundle pathOption)
            {
              // WindowLayoutBundle and CustomColors are PathOptionBundles too, so they are
              // resolved here; WindowLayoutBundle supplies its own Resolve.
              pathOption.Resolve(ref entries);
            }
            if (option.ExcludeFromUI)
              Options.RemoveAt(ii);
            else ii++;
          }
        }
        catch (Exception e)
        {
          Log.Add(e.Message);
        }
      }

      /// <summary>
      /// A PathOptionBundle with children contributes only its checked children, never its own
      /// TruePaths; one without children contributes its own. CustomToolbarsOptionBundle
      /// contributes one external copy per checked child. Any other bundle type contributes
      /// nothing.
      /// </summary>
      public List<ICopyInstruction> GetCopyInstructions()
      {
        List<ICopyInstruction> instructions = new List<ICopyInstruction>();
        foreach (OptionBundle option in Options)
        {
          if (!option.Checked || option.ExcludeFromUI)
            continue;

          if (option is PathOptionBundle pathOption)
          {
            foreach (PathOptionBundle child in pathOption.Children)
            {
              if (!child.Checked || child.ExcludeFromUI)
                continue;

              instructions.AddRange(child.GetInstructions());
            }
            if (pathOption.Children.Count <= 0)
              instructions.AddRange(pathOption.GetInstructions());
          }
          else if (option is CustomToolbarsOptionBundle customToolbarsOption)
          {
            foreach (CustomToolbarsOptionBundle.CustomToolbarOptionBundle child in customToolbarsOption.Children)
            {
              if (child.Checked)
                instructions.AddRange(child.GetInstructions());
            }
          }
        }
        return instructions;
      }
    }

    /// <summary>
    /// Checked can only be set through the constructor, so whether a bundle is selected is fixed
    /// when it is built.
    /// </summary>
    internal abstract class OptionBundle
    {
      public abstract List<ICopyInstruction> GetInstructions();

      public string Name { get; set; }

      public string Tooltip { get; set; }

      public bool Checked { get; private set; }

      public bool ExcludeFromUI { get; set; }

      protected OptionBundle(string name, bool @checked, string tooltip)
      {
        Name = name;
        Checked = @checked;
        Tooltip = tooltip;
        ExcludeFromUI = false;
      }
    }

    /// <summary>
    /// MatchPaths hold slash-written glob patterns that are turned into regex text once, in the
    /// constructor. TruePaths collect the full paths that matched, and Children are filled by
    /// FindChildren through ChildConstructor.
    /// </summary>
    internal class PathOptionBundle : OptionBundle
    {
      /// <summary>
      /// When true, each entry this bundle matches is removed from the shared list it was resolved
      /// against.
      /// </summary>
      public bool ExclusiveMatch { get; set; }
      public List<string> MatchPaths { get; private set; }
      public HashSet<string> TruePaths { get; private set; }
      public int PathLimt { get; set; }

      public Func<PathOptionBundle> ChildConstructor { get; private set; }
      public List<PathOptionBundle> Children { get; private set; }

      public PathOptionBundle(string name, string tooltip, bool @checked, params string[] paths) : base(name, @checked, tooltip)
      {
        ExclusiveMatch = false;
        PathLimt = int.MaxValue;
        MatchPaths = new List<string>(paths);
        TruePaths = new HashSet<string>();
        Children = new List<PathOptionBundle>();
        UpdatePathGlobs();
      }

      public PathOptionBundle(string name, string tooltip, bool @checked, string path, Func<PathOptionBundle> children) : base(name, @checked, tooltip)
      {
        ExclusiveMatch = false;
        PathLimt = int.MaxValue;
        MatchPaths = new List<string>();
        MatchPaths.Add(path);
        ChildConstructor = children;
        TruePaths = new HashSet<string>();
        Children = new List<PathOptionBundle>();
        UpdatePathGlobs();
      }

      /// <summary>
      /// Each matched path becomes one SimpleCopy; directories are expanded into files later, in
      /// ResolveInstructions.
      /// </summary>
      public override List<ICopyInstruction> GetInstructions()
      {
        List<ICopyInstruction> instructions = new List<ICopyInstruction>(TruePaths.Count);
        foreach (string path in TruePaths)
        {
          instructions.Add(new SimpleCopy(path));
        }
        return instructions;
      }

      private void UpdatePathGlobs()
      {
        for (int ii = 0; ii < MatchPaths.Count; ii++)
        {
          string path = MatchPaths[ii];

          // Patterns are written with '/' and converted to the platform separator before matching.
          // The separator is escaped, so on Windows the regex reads it as a literal backslash.
          path = path.Replace("/", Regex.Escape(Path.DirectorySeparatorChar.ToString()));

          path = path.Replace("*.", @"[\s\S]+\.");
          path = path.Replace("*.*", @"[\s\S]+\.[\s\S]+");
          path = path.Replace("**", @"[\s\S]*");
          MatchPaths[ii] = path;
        }
      }

      /// <summary>
      /// Each pattern is first tried as a literal suffix, which only succeeds for patterns that
      /// conversion left unchanged, such as "scripts". It is then tried as an unanchored,
      /// case-insensitive regex, so it matches anywhere in the full path. A pattern that is not
      /// valid regex throws, and InitData catches that.
      /// </summary>
      public bool MatchesPath(string input)
      {
        if (string.IsNullOrEmpty(input))
          return false;

        foreach (string path in MatchPaths)
        {
          if (input.EndsWith(path))
            return true;

          if (Regex.IsMatch(input, path, RegexOptions.IgnoreCase))
            return true;
        }

        return false;
      }

      /// <summary>
      /// Looks only at the direct entries of root. Children are created lazily through
      /// ChildConstructor, and each child's Name doubles as the regex that renames it.
      /// </summary>
      public void FindChildren(string root)
      {
        if (ChildConstructor == null)
          return;

        List<string> entries = Directory.EnumerateFileSystemEntries(root).ToList();

        if (entries.Count == 0)
          return;

        PathOptionBundle child = null;

        for (int ii = 0; ii < entries.Count;)
        {
          if (child == null)
            child = ChildConstructor();

          string entry = entries[ii];

          // Empty entries are removed, so the index stays where it is.
          if (string.IsNullOrEmpty(entry))
          {
            entries.RemoveAt(ii);
            continue;
          }

          // An entry the current child does not match is skipped, and the same child is kept for
          // the next entry.
          if (!child.MatchesPath(entry))
          {
            ii++;
            continue;
          }

          child.TruePaths.Add(entry);

          if (child.ExclusiveMatch)
          {
            entries.RemoveAt(ii);
          }
          else
          {
            ii++;
          }

          // After each match, the child is named from the first regex group of its own Name
          // applied to the entry's last path segment. A child is added to Children only when that
          // group exists. It is then closed off while it holds no more than its PathLimt entries,
          // so that a fresh child collects the next match.
          string name = entry.Split(Path.DirectorySeparatorChar).LastOrDefault();
          if (name == null)
            name = string.Empty;
          // For example, an entry ending in "Foo (ab-12)" matched against the plug-in child
          // pattern gives group 1 "Foo", which replaces the pattern as the child's Name.
          Match match = Regex.Match(name, child.Name);

          if (match.Groups.Count >= 2)
          {
            child.Name = match.Groups[1].Value;
            if (!Children.Contains(child))
              Children.Add(child);
          }
          // Neither ChildConstructor sets PathLimt, so a child keeps int.MaxValue and this test
          // always passes: each child holds a single entry. A child that never received a group is
          // dropped here without being added to Children.
          if (child.PathLimt >= child.TruePaths.Count)
          {
            child = null;
            continue;
          }
        }
      }

      public override string ToString()
      {
        return Name + " - " + string.Join(", ", MatchPaths);
      }

      /// <summary>
      /// Walks the shared list, removing empty entries. An entry is skipped if it is a directory
      /// with no files or if it does not match; otherwise its children are found and it is
      /// recorded. Returns true if anything matched, though InitData ignores the result.
      /// </summary>
      public virtual bool Resolve(ref List<string> entries)
      {
        int index = 0;
        bool matched = false;
        while (index < entries.Count)
        {
          string entry = entries[index];
          if (string.IsNullOrEmpty(entry))
          {
            entries.RemoveAt(index);
            continue;
          }
          index++;

          if (IsDirectoryAndIsEmpty(entry) || !MatchesPath(entry))
            continue;

          FindChildren(entry);
          TruePaths.Add(entry);
          matched = true;
          if (ExclusiveMatch)
          {
            // Steps back over the increment made above, so the RemoveAt targets the matched entry
            // and the next entry slides into its slot.
            index--;
            entries.RemoveAt(index);
          }
        }

        return matched;
      }

      /// <summary>
      /// True only for an existing directory with no files at any depth. A directory holding only
      /// empty subfolders counts as empty, and a file or a missing path gives false.
      /// </summary>
      protected static bool IsDirectoryAndIsEmpty(string entry)
      {
        if (!Directory.Exists(entry))
          return false;

        if (Directory.EnumerateFiles(entry).Any())
          return false;

        if (Directory.EnumerateFiles(entry, "*.*", SearchOption.AllDirectories).Any())
          return false;

        return true;
      }
    }

    /// <summary>
    /// Has no match patterns. Its Resolve gathers containers.xml and the workspace files from every
    /// Scheme__* folder inside an entry ending in "settings", and it removes nothing from the
    /// shared list.
    /// </summary>
    internal class WindowLayoutBundle : PathOptionBundle
    {
      public WindowLayoutBundle()
        : base("Window Layout", "Window layouts and customisations in the default scheme", true, Array.Empty<string>())
      {

      }

      /// <summary>
      /// Each collected file gets the same list of replacements. For every toolbar file with a
      /// path, its absolute path inside a file_name element is swapped for a relative one, so that
      /// a file_name holding &lt;data&gt;\UI\default.rui becomes UI\default.rui.
      /// </summary>
      public override List<ICopyInstruction> GetInstructions()
      {
        List<ICopyInstruction> instructions = new List<ICopyInstruction>(TruePaths.Count);
        foreach (string filePath in TruePaths)
        {
          List<KeyValuePair<string, string>> replacements = new List<KeyValuePair<string, string>>();
          foreach (ToolbarFile file in RhinoApp.ToolbarFiles)
          {
            if (string.IsNullOrEmpty(file.Path))
              continue;

            // Both separator forms are added, so the path is found whether it was stored with '\'
            // or with '/'. On Windows the '\' form is the unchanged path.
            char[] seps = { '\\', '/' };
            foreach (char sep in seps)
            {
              string find = $">{file.Path.Replace(Path.DirectorySeparatorChar, sep)}</file_name>";
              string rep = $">{GetRelativePath(file)}</file_name>";

              replacements.Add(new KeyValuePair<string, string>(find, rep));
            }
          }
          instructions.Add(new CopyWithContentsReplace(filePath, replacements));
        }

        return instructions;
      }

      /// <summary>
      /// A plug-in file keeps its path from the packages or Plug-ins folder onward, with the
      /// leading separator dropped; for example, &lt;x&gt;\packages\Foo\a.rui becomes
      /// packages\Foo\a.rui. A file under the data UI folder becomes UI\&lt;name&gt;, and anything
      /// else becomes external\&lt;name&gt;, which lines up with the "external/" entries written by
      /// AddFileToZip.
      /// </summary>
      private static string GetRelativePath(ToolbarFile file)
      {
        if (FileLivesInPlugIn(file.Path))
        {
          char sep = Path.DirectorySeparatorChar;
          string ends = $@"{sep}packages{sep}";
          int key = file.Path.IndexOf(ends);
          if (key < 0)
          {
            string ends2 = $@"{sep}Plug-ins{sep}";
            key = file.Path.IndexOf(ends2);
          }

          if (key >= 0)
            return file.Path.Substring(key + 1);

          return "";
        }

        string parentFolder = Path.Combine(TransferSettingsUtilities.CleanedDataDirectory, "UI");
        if (file.Path.StartsWith(parentFolder))
        {
          return Path.Combine("UI", Path.GetFileName(file.Path));
        }

        return Path.Combine("external", Path.GetFileName(file.Path));
      }

      /// <summary>
      /// A case-sensitive substring test for a packages or Plug-ins folder segment anywhere in the
      /// path.
      /// </summary>
      internal static bool FileLivesInPlugIn(string filePath)
      {
        if (string.IsNullOrEmpty(filePath))
          return false;

        char sep = Path.DirectorySeparatorChar;
        string ends = $@"{sep}packages{sep}";
        if (filePath.IndexOf(ends) >= 0)
          return true;

        string ends2 = $@"{sep}Plug-ins{sep}";
        if (filePath.IndexOf(ends2) >= 0)
          return true;

        return false;
      }

      /// <summary>
      /// Only reads the entry list and always returns true, whether or not any scheme files were
      /// found.
      /// </summary>
      public override bool Resolve(ref List<string> entries)
      {
        foreach (string entry in entries)
        {
          if (entry.EndsWith("settings"))
          {
            foreach (string scheme in Directory.EnumerateDirectories(entry, "Scheme__*"))
            {
              foreach (string containers in Directory.EnumerateFiles(scheme, "containers.xml"))
              {
                TruePaths.Add(containers);
              }

              string workspace = Path.Combine(scheme, "workspaces");
              if (Directory.Exists(workspace))
              {
                foreach (string workspaceFile in Directory.EnumerateFiles(workspace))
                {
                  TruePaths.Add(workspaceFile);
                }
              }
            }
          }
        }

        return true;
      }
    }

    /// <summary>
    /// Creates one child per open toolbar file that has a path and is not built in, not inside a
    /// plug-in folder, and not internal to the data folder. Its own GetInstructions is empty;
    /// GetCopyInstructions reads the children directly.
    /// </summary>
    internal class CustomToolbarsOptionBundle : OptionBundle
    {
      public List<CustomToolbarOptionBundle> Children { get; private set; }

      public CustomToolbarsOptionBundle() : base("Custom Toolbars", true, "All of your Custom RUI Files")
      {
        Children = new List<CustomToolbarOptionBundle>();

        foreach (ToolbarFile file in RhinoApp.ToolbarFiles)
        {
          if (string.IsNullOrEmpty(file.Path))
            continue;

          if (FileLivesInAssembly(file))
            continue;

          if (WindowLayoutBundle.FileLivesInPlugIn(file.Path))
            continue;

          if (ToolbarIsInternal(file))
            continue;

          Children.Add(new CustomToolbarOptionBundle(file.Path));
        }
      }

      private static bool FileLivesInAssembly(ToolbarFile file)
      {
        // When no controller or file is found for the id, the toolbar is treated as not coming
        // from an assembly.
        Rhino.UI.Internal.TabPanels.ToolBarFileController c = Rhino.UI.Internal.TabPanels.ToolBarFileController.FromFileId(file.Id);
        if (c == null || c.File == null)
          return false;

        Rhino.UI.Internal.RuiIo.RuiFileSource src = c.File.FileSource;
        return src == Rhino.UI.Internal.RuiIo.RuiFileSource.Assembly
            || src == Rhino.UI.Internal.RuiIo.RuiFileSource.BuiltInDefaults;
      }

      /// <summary>
      /// Files under the data folder count as internal, except those under its external folder;
      /// files outside the data folder do not.
      /// </summary>
      private static bool ToolbarIsInternal(ToolbarFile file)
      {
        string root = TransferSettingsUtilities.CleanedDataDirectory;

        string externalFolder = Path.Combine(root, "external");
        if (file.Path.StartsWith(externalFolder))
          return false;

        if (file.Path.StartsWith(root))
          return true; // which implies that it is not external

        return false;
      }

      public override List<ICopyInstruction> GetInstructions()
      {
        return new List<ICopyInstruction>();
      }

      public class CustomToolbarOptionBundle : OptionBundle
      {
        public string FilePath { get; private set; }

        /// <summary>
        /// The display name is the file name and the tooltip is the full path; each child starts
        /// out checked.
        /// </summary>
        public CustomToolbarOptionBundle(string filePath) : base(Path.GetFileName(filePath), true, filePath)
        {
          FilePath = filePath;
        }

        public override List<ICopyInstruction> GetInstructions()
        {
          // Exported as an external copy, so it lands under "external/" and is read from its
          // original location.
          return new List<ICopyInstruction> { new ExternalFileCopy(FilePath) };
        }
      }
    }

    /// <summary>
    /// TruePaths are filled in the constructor with one colors.txt path per Localization subfolder,
    /// whether or not that file exists. ResolveInstructions later drops any path that is neither a
    /// file nor a directory.
    /// </summary>
    internal class CustomColors : PathOptionBundle
    {
      private static string Localization => Path.Combine(TransferSettingsUtilities.CleanedDataDirectory, "Localization");
      public CustomColors() : base("Custom Colors", "custom colors.txt", true, "NON_EXISTANT_PATH")
      {
        if (Directory.Exists(Localization))
        {
          foreach (string localization in Directory.EnumerateDirectories(Localization))
          {
            TruePaths.Add(Path.Combine(localization, "Support", "colors.txt"));
          }
        }
      }
    }

    internal static class TransferSettingsUtilities
    {
      /// <summary>
      /// Names matched as file-name suffixes by CloneDirectories; files ending with them are not
      /// cloned.
      /// </summary>
      static readonly HashSet<string> Ignores = new HashSet<string> { ".DS_Store" };

      /// <summary>
      /// The trailing separator is trimmed, so "&lt;data&gt;\" becomes "&lt;data&gt;" and
      /// Path.Combine and prefix replacement give matching results.
      /// </summary>
      public static string CleanedDataDirectory
      {
        get
        {
          string root = Rhino.ApplicationSettings.FileSettings.GetDataFolder(true);

          if (root.EndsWith(Path.DirectorySeparatorChar.ToString()))
            root = root.Substring(0, root.Length - 1);

          return root;
        }
      }

      /// <summary>
      /// A fixed name under the system temp path, shared by RunCommand and CreateRhinoSettingsFile,
      /// which both delete and recreate it.
      /// </summary>
      public static string TempSupportFolder
      {
        get
        {
          return Path.Combine(Path.GetTempPath(), "temp-support-zip");
        }
      }

      public static string RhinoSettingFileExtension => ".rhsettings";

      /// <summary>
      /// Gives e.g. "Settings_&lt;major&gt;_mac.rhsettings"; on a platform that is neither Windows
      /// nor macOS the OS part is empty, giving "Settings_&lt;major&gt;_.rhsettings".
      /// </summary>
      public static string DefaultRhinoSettingsFileName =>
      $"Settings_{RhinoApp.Version.Major}_{OsName}{RhinoSettingFileExtension}";

      private static string OsName
      {
        get
        {
          if (Rhino.Runtime.HostUtils.RunningOnWindows)
            return "win";

          if (Rhino.Runtime.HostUtils.RunningOnOSX)
            return "mac";

          return string.Empty;
        }
      }

      /// <summary>
      /// A message with a severity, which defaults to Important; TryDeleteDirectory decides its
      /// result from these severities.
      /// </summary>
      public struct CopyError
      {
        public string Message;
        public CopyErrorSeverity Severity;
        public CopyError(string message) { Message = message; Severity = CopyErrorSeverity.Important; }
        public CopyError(string message, CopyErrorSeverity severity) { Message = message; Severity = severity; }
      }

      /// <summary>
      /// Recurses into subfolders before copying the files of the current folder. Target paths are
      /// made by replacing every occurrence of source, and errors are collected rather than thrown.
      /// A missing source gives an empty list.
      /// </summary>
      public static List<CopyError> CloneDirectories(string source, string destination)
      {
        List<CopyError> errors = new List<CopyError>();
        try
        {
          if (!Directory.Exists(source))
            return errors;

          Directory.CreateDirectory(destination);
          foreach (string folder in Directory.EnumerateDirectories(source))
          {
            string newFolder = folder.Replace(source, destination);
            errors.AddRange(CloneDirectories(folder, newFolder));
          }

          foreach (string file in Directory.EnumerateFiles(source))
          {
            string newFile = file.Replace(source, destination);
            bool isIgnore = false;
            foreach (string ignore in Ignores)
            {
              isIgnore = newFile.EndsWith(ignore);
              if (isIgnore)
                break;
            }

            if (isIgnore)
              continue;

            try
            {
              if (!ForceCopy(file, newFile, out CopyError error))
                errors.Add(error);
            }
            catch (Exception e)
            {
              errors.Add(GetError(e.Message, newFile));
            }
          }
        }
        catch (Exception e)
        {
          errors.Add(new CopyError(e.Message));
        }
        return errors;
      }

      /// <summary>
      /// Failures on .log files are marked Unimportant, and all others Important.
      /// </summary>
      private static CopyError GetError(string msg, string newFile)
      {
        CopyErrorSeverity severity = CopyErrorSeverity.Important;
        if (Path.GetExtension(newFile).EndsWith(".log", StringComparison.OrdinalIgnoreCase))
        {
          severity = CopyErrorSeverity.Unimportant;
        }
        return new CopyError(msg, severity);
      }

      public enum CopyErrorSeverity
      {
        Unimportant = 0,
        Important = 1
      }

      /// <summary>
      /// The error is preset so that every false return carries a message. After a failed first
      /// copy, .txt and .log targets report success without being copied. Other targets get up to
      /// four delete attempts, and an IOException during a delete clears the read-only flag
      /// instead. The final copy below also runs after a successful first copy, and its outcome is
      /// what the method returns.
      /// </summary>
      public static bool ForceCopy(string file, string newFile, out CopyError error)
      {
        error = GetError($"Could not Copy file {newFile}", newFile);

        try
        {
          File.Copy(file, newFile, true); ;
        }
        catch
        {
          // try to remove read-only flags
          // try to remove file entirely if it exists

          if (newFile.EndsWith(".txt") ||
               newFile.EndsWith(".log"))
          {
            // text logs and options are not all that useful,
            // skip copying if they cannot be copied
            return true;
          }

          // A delete that succeeds leaves the loop running; deleting a file that no longer exists
          // does nothing, so the loop ends after four passes and falls through to the final copy.
          for (int ii = 0; ii <= 3; ii++)
          {
            try
            {
              File.Delete(newFile);
              if (File.Exists(newFile))
                return false; // failed to copy
            }
            catch (IOException)
            {
              try
              {
                FileAttributes attributes = File.GetAttributes(newFile);
                if ((attributes & FileAttributes.ReadOnly) != 0)
                {
                  FileAttributes copyAttributes = attributes & ~FileAttributes.ReadOnly;
                  File.SetAttributes(newFile, copyAttributes);
                }
                // Setting ii to int.MaxValue and the break both end the loop, and control moves on
                // to the final copy.
                ii = int.MaxValue;
                break;
              }
              catch (Exception e)
              {
                error = GetError($"Failed to clear read-only flag: {e.Message}", newFile);
                return false;
              }
            }
            catch (UnauthorizedAccessException e)
            {
              error = GetError($"Access denied: {e.Message}", newFile);
              return false;
            }
            catch (Exception e)
            {
              error = GetError($"Unexpected error deleting file: {e.Message}", newFile);
              return false;
            }
          }
        }

        // try to copy file now that the blocker is out
        try
        {
          File.Copy(file, newFile, true);
          return File.Exists(newFile);
        }
        catch (Exception e)
        {
          error = GetError(e.Message, newFile);
          return false;
        }
      }

      /// <summary>
      /// Returns true when the directory is missing, when it is deleted in one step, or when every
      /// collected error is Unimportant. The fallback empties nested folders and files but does not
      /// remove the directory itself.
      /// </summary>
      public static bool TryDeleteDirectory(string directory, out List<CopyError> errors)
      {
        errors = new List<CopyError>();
        try
        {
          // if does not exist, nothing to do
          if (!Directory.Exists(directory))
            return true;

          // try to delete whole directory immediately:
          // if an exception is thrown then delete each individual file and nested folder
          try
          {
            Directory.Delete(directory, true);
            return true;
          }
          catch
          {
            // could not delete entire folder:
            // clean up its contents individually

            // 1 delete nested folders
            foreach (string folder in Directory.EnumerateDirectories(directory))
            {
              // A subfolder's errors are kept only when that subfolder reports failure, so its
              // Unimportant errors are dropped.
              if (!TryDeleteDirectory(folder, out List<CopyError> subErrors))
                errors.AddRange(subErrors);
            }

            // 2 delete files in this folder and make note of any failures
            foreach (string file in Directory.EnumerateFiles(directory))
            {
              try
              {
                File.Delete(file);
              }
              catch (Exception e)
              {
                CopyErrorSeverity severity = CopyErrorSeverity.Important;
                if (file.EndsWith(".log", StringComparison.OrdinalIgnoreCase))
                  severity = CopyErrorSeverity.Unimportant;
                errors.Add(new CopyError(e.Message, severity));
              }
            }
          }
        }
        catch (Exception e)
        {
          errors.Add(new CopyError(e.Message));
        }

        return errors.All(e => e.Severity == CopyErrorSeverity.Unimportant);
      }
    }

    /// <summary>
    /// Path is the source location. Resolve receives the temp-side path after the copy, and
    /// ResolveInstruction ignores its return value.
    /// </summary>
    internal interface ICopyInstruction
    {
      string Path { get; }
      bool Resolve(string path);
    }
  }
}
