/*
 * Lists the settings groups offered for export and turns the checked ones into copy instructions.
 * GetCopyInstructions first resolves every path bundle, in constructor order, against one shared
 * list of the data directory's top-level entries. Exclusive bundles remove what they match from
 * that list, so earlier bundles can hide entries from later ones. It then asks each checked
 * bundle, or its checked children, for ICopyInstruction items. Path rules are simple globs
 * rewritten into case-insensitive regular expressions. Child rules use a regex name whose first
 * group becomes the child's display name.
 */
using Eto.Forms;
using Rhino.ApplicationSettings;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Text.RegularExpressions;

namespace Commands.Commands.ImportExportSettings;

internal class OptionsExportViewModel : SimpleViewModel
{
    /// <summary>
    /// Top-level bundles in constructor order, which is also the order in which InitOptionData
    /// resolves them against the shared entry list.
    /// </summary>
    public BundleCollection Options { get; } = new();

    /// <summary>
    /// Collects the message of any exception raised while scanning the data directory, so it does
    /// not escape GetCopyInstructions.
    /// </summary>
    public List<string> Log { get; } = new();

    public string PreviousFilePath { get; set; }
        = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), TransferSettingsUtilities.DefaultRhinoSettingsFileName);

    public IndirectBinding<object> RefreshViewBinding { get; }
    // Bindings are obligated to return a value, it doesn't matter what value it is for our usage
    public object RefreshViewObject { get; } = new();

    public OptionsExportViewModel()
    {
        // Ignore is added first and is exclusive, so its matches leave the shared entry list
        // before any other bundle sees them; being ExcludeFromUI, it is then dropped from Options
        // and yields no instructions.
        Options.Add(new PathOptionBundle("Ignore", "Items that are never copied", false, "License Manager", ".DS_Store", "ra_cache.txt", "keypairs", "proxy.txt", "EBWebView")
        {
            ExcludeFromUI = true,
            ExclusiveMatch = true
        });

        // Claims the Plug-ins folder exclusively; each entry inside it whose last path segment
        // fits the child's name regex becomes its own checkable child, and with PathLimt 1 a fresh
        // child is made after every match.
        Options.Add(new PathOptionBundle("Plug-ins", "Plug-ins not installed via YAK", true, "Plug-ins", children: () => new PathOptionBundle(@"([\s\S]+) \([\w-]+\)", "An installed plug-in and all of its data", true, "**"))
        {
            ExclusiveMatch = true,
            PathLimt = 1
        });

        // Not exclusive, so whatever its two rules match stays in the shared list for the bundles
        // after it.
        Options.Add(new PathOptionBundle("Toolbars", "default.rui and any other internal RUIs in the default scheme", true, "UI", "settings/Scheme__Default/[\\w.-_]+_([\\w-]+).xml"));
        Options.Add(new PathOptionBundle("Scripts", "Saved scripts", true, "scripts") { ExclusiveMatch = true });
        // Matching settings without removing it keeps that entry available to the window layout
        // and imported RUI bundles. Only entries inside settings whose file name fits the
        // settings-Scheme__ name regex become named children; for example, the rule Scheme__**
        // becomes Scheme__[\s\S]* after glob rewriting.
        Options.Add(new PathOptionBundle("Schemes", "Schemes", true, "settings", children: () => new PathOptionBundle(@"settings-Scheme__([\w_-]+).xml", "A scheme", true, "Scheme__**", "**-Scheme__**.xml")));
        // Found through WindowLayoutBundle's own Resolve, which looks inside settings rather than
        // applying rules.
        Options.Add(new WindowLayoutBundle());
        Options.Add(new CustomToolbarsOptionBundle());
        Options.Add(new PathOptionBundle("Imported RUI Files", "Toolbars extracted from a .rhc file", true, "imported_rui_files", "settings/**/imported_rui_files"));
        Options.Add(new LegacyOptionBundle());
        Options.Add(new CustomColors());

        RefreshViewBinding = Binding.Property((OptionsExportViewModel vm) => vm.RefreshViewObject);
    }

    // While this won't find every avenue, it covers the standard stuff, default.rui, imported toolbars,
    // and scripts. Any thing in plug-in and external data locations won't be found.
    private void InitOptionData()
    {
        // When the data directory is missing nothing is resolved, and instructions come only from
        // what the bundles already hold.
        var dataDirectory = TransferSettingsUtilities.CleanedDataDirectory;
        if (!Directory.Exists(dataDirectory))
            return;

        try
        {
            // Only top-level entries are listed; deeper items are reached through FindChildren or
            // Resolve overrides. This single list is handed to each path bundle in turn and
            // shrinks as exclusive bundles claim entries.
            var commonEntries = Directory.EnumerateFileSystemEntries(dataDirectory)
                .ToList();

            // The index advances only when the option is kept, because RemoveAt shifts the next
            // option into slot i.
            for (var i = 0; i < Options.Count;)
            {
                var option = Options[i];
                if (option is PathOptionBundle currentPath)
                    currentPath.Resolve(ref commonEntries);

                // Excluded options are dropped only after resolving, so they still consume
                // entries.
                if (option.ExcludeFromUI)
                    Options.RemoveAt(i);
                else
                    i++;
            }
        }
        catch (Exception exc)
        {
            Log.Add(exc.Message);
        }
    }

    public List<ICopyInstruction> GetCopyInstructions()
    {
        InitOptionData();

        var copyInstructions = new List<ICopyInstruction>();

        foreach (var option in Options)
        {
            if (!option.Checked || option.ExcludeFromUI)
                continue;

            // The first case also takes WindowLayoutBundle and CustomColors, whose overridden
            // GetInstructions is reached through virtual dispatch; bundles of any other type add
            // nothing.
            switch (option)
            {
                case PathOptionBundle pathOption:
                {
                    // Children are cast to PathOptionBundle, the type FindChildren creates; each
                    // is checked on its own, so unticking one plug-in or scheme drops only that
                    // child's paths.
                    foreach (PathOptionBundle child in pathOption.Children)
                    {
                        if (child.Checked && !child.ExcludeFromUI)
                            copyInstructions.AddRange(child.GetInstructions());
                    }

                    // A bundle with children is represented only by them; a childless one, such as
                    // Scripts, or Plug-ins when nothing inside matched, copies its own TruePaths.
                    if (pathOption.Children.Count <= 0)
                        copyInstructions.AddRange(pathOption.GetInstructions());
                    break;
                }
                case LegacyOptionBundle legacyOption:
                {
                    copyInstructions.AddRange(legacyOption.GetInstructions());
                    break;
                }
                // The parent toolbar bundle yields no instructions itself; only its checked
                // children, one per RUI file, are copied.
                case CustomToolbarsOptionBundle toolbarsOption:
                {
                    foreach (CustomToolbarsOptionBundle.CustomToolbarOptionBundle bundle in toolbarsOption.Children)
                    {
                        if (bundle.Checked)
                            copyInstructions.AddRange(bundle.GetInstructions());
                    }
                    break;
                }
            }
        }

        return copyInstructions;
    }

    /// <summary>
    /// List of options the user can select from in the Eto UI
    /// </summary>
    public class BundleCollection : DataStoreCollection<OptionBundle>, ITreeGridStore<OptionBundle> { }
}

/// <summary>
/// Base for every row in the export tree: a checkable, named item with a tooltip that produces its
/// own copy instructions. Rows start collapsed.
/// </summary>
internal abstract class OptionBundle : TreeGridItem, IOptionBundle
{
    public string Name { get; set; }
    public string Tooltip { get; set; }

    public bool Checked { get; set; }

    public bool ExcludeFromUI { get; set; }

    public OptionBundle(string name, bool @checked, string tooltip)
    {
        Name = name;
        Checked = @checked;
        Tooltip = tooltip;

        Expanded = false;
    }

    public abstract List<ICopyInstruction> GetInstructions();
}

internal class PathOptionBundle : OptionBundle
{
    /// <summary>
    /// The constructors rewrite these rules in place, so after construction they are regex patterns
    /// rather than globs.
    /// </summary>
    public List<string> MatchPaths { get; } = new();
    /// <summary>
    /// Paths matched during resolution; being a set, matching the same entry again adds nothing.
    /// </summary>
    public HashSet<string> TruePaths { get; } = new();

    /// <summary>
    /// When true, a matched entry is removed from the list being scanned, so no later bundle or
    /// sibling child can match it.
    /// </summary>
    public bool ExclusiveMatch { get; set; }
    /// <summary>
    /// Read on a child by FindChildren; with the default int.MaxValue, the reset test there always
    /// passes.
    /// </summary>
    public int PathLimt { get; set; } = int.MaxValue;

    /// <summary>
    /// When null, FindChildren returns at once and the bundle never gets children.
    /// </summary>
    public Func<PathOptionBundle> ChildConstructor { get; }

    public PathOptionBundle(
        string name,
        string tooltip,
        bool @checked,
        params string[] paths) : base(name, @checked, tooltip)
    {
        MatchPaths = paths.ToList();
        Expanded = false;
        UpdatePathGlobs();
    }

    public PathOptionBundle(
        string name,
        string tooltip,
        bool @checked,
        string path,
        Func<PathOptionBundle> children) : base(name, @checked, tooltip)
    {
        MatchPaths.Add(path);
        ChildConstructor = children;
        UpdatePathGlobs();
    }

    public override List<ICopyInstruction> GetInstructions()
    {
        // Each matched path becomes a SimpleCopy, which carries just the path.
        return TruePaths.Select(t => (ICopyInstruction)new SimpleCopy(t)).ToList();
    }

    /// <summary>
    /// Converts all of the simple rules to regular expressions.
    /// </summary>
    private void UpdatePathGlobs()
    {
        for (int i = 0; i < MatchPaths.Count; i++)
        {
            var path = MatchPaths[i];
            path = path.Replace("/", Regex.Escape(Path.DirectorySeparatorChar.ToString()));
            path = path.Replace("*.", @"[\s\S]+\.");
            path = path.Replace("*.*", @"[\s\S]+\.[\s\S]+");
            path = path.Replace("**", @"[\s\S]*");

            MatchPaths[i] = path;
        }
    }

    public bool MatchesPath(string input)
    {
        if (string.IsNullOrEmpty(input))
            return false;

        // Each rule is tried first as a literal suffix, then as an unanchored case-insensitive
        // regex, so a match anywhere in the full path counts.
        foreach (var path in MatchPaths)
        {
            if (input.EndsWith(path))
                return true;

            if (Regex.IsMatch(input, path, RegexOptions.IgnoreCase))
                return true;
        }

        return false;
    }

    /// <summary>
    /// Iterates through all of the sub directories of the root, and applies child rules.
    /// </summary>
    public void FindChildren(string root)
    {
        if (ChildConstructor is null)
            return;

        var list = Directory.EnumerateFileSystemEntries(root).ToList();

        if (list.Count == 0)
            return;

        PathOptionBundle child = null;

        // The index advances only when an entry stays in the list; one child instance keeps
        // collecting matches until it is reset below.
        for (var i = 0; i < list.Count;)
        {
            if (child is null)
                child = ChildConstructor();

            child.Parent = this;

            var entry = list[i];

            if (string.IsNullOrEmpty(entry))
            {
                list.RemoveAt(i);
                continue;
            }

            if (!child.MatchesPath(entry))
            {
                i++;
                continue;
            }

            // Ensures that children of a PathBundle are not double counted for them
            child.TruePaths.Add(entry);

            if (child.ExclusiveMatch)
                list.RemoveAt(i);
            else
                i++;

            // The child is named and added on every match, then reset while it holds no more
            // than its PathLimt paths.
            // The child's Name is used as the regex here, and its first capture group replaces
            // that Name, e.g. "Foo (abc-1)" becomes "Foo" for the plug-in rule.
            var match = Regex.Match(entry.Split(Path.DirectorySeparatorChar).LastOrDefault(), child.Name);

            // The child is renamed to group 1 and listed only when the name regex yields a group
            // beyond the whole match; otherwise the entry stays in its TruePaths, but the child is
            // not listed. Contains stops a reused child from being added twice.
            if (match.Groups.Count >= 2)
            {
                child.Name = match.Groups[1].Value;

                if (!Children.Contains(child))
                    Children.Add(child);
            }

            if (child.PathLimt >= child.TruePaths.Count)
                child = null;
        }

        return;
    }

    public override string ToString()
    {
        return $"{Name} - {string.Join(", ", MatchPaths)}";
    }

    /// <summary>
    /// Empty entries are removed and empty directories skipped. Each matched entry is searched for
    /// children and recorded. An exclusive bundle then removes that entry, first stepping the index
    /// back because it was already advanced. Returns whether anything matched.
    /// </summary>
    public virtual bool Resolve(ref List<string> entries)
    {
        int i = 0;
        bool hasfoundnewmatch = false;

        while (i < entries.Count)
        {
            var entry = entries[i];

            if (string.IsNullOrEmpty(entry))
            {
                entries.RemoveAt(i);
                continue;
            }

            i++;

            if (IsDirectoryAndIsEmpty(entry))
                continue;

            if (!MatchesPath(entry))
                continue;

            FindChildren(entry);
            TruePaths.Add(entry);
            hasfoundnewmatch = true;

            if (!ExclusiveMatch)
                continue;

            i--;
            entries.RemoveAt(i);
        }

        return hasfoundnewmatch;
    }

    /// <summary>
    /// True only for an existing directory with no files at any depth; a folder holding only empty
    /// subfolders counts as empty.
    /// </summary>
    static protected bool IsDirectoryAndIsEmpty(string entry)
    {
        if (!Directory.Exists(entry))
            return false;

        if (Directory.EnumerateFiles(entry).Any())
            return false;

        return !Directory.EnumerateFiles(entry, "*.*", SearchOption.AllDirectories).Any();
    }
}

/// <summary>
/// A version of a <see cref="PathOptionBundle"/> specifically tailored for window arragnements.
/// </summary>
internal class WindowLayoutBundle : PathOptionBundle
{
    /// <summary>
    /// With no rules, MatchesPath is never true here; paths come only from the Resolve override.
    /// </summary>
    public WindowLayoutBundle() : base(
        "Window Layout",
        "Window layouts and customisations in the default scheme",
        true)
    {
    }

    /// <summary>
    /// Each layout file gets a CopyWithContentsReplace whose pairs rewrite every cached RUI file's
    /// absolute path inside a file_name element into GetRelativePath's form. Backslash and
    /// forward-slash spellings are both added, so on Windows a default.rui in the data UI folder
    /// maps to &gt;UI\default.rui&lt;/file_name&gt;.
    /// </summary>
    public override List<ICopyInstruction> GetInstructions()
    {
        var instructions = new List<ICopyInstruction>(TruePaths.Count);

        foreach (var path in TruePaths)
        {
            var replacementPairs = new List<(string Old, string New)>();

            foreach (var file in RuiCache.GlobalInstance.Files)
            {
                if (string.IsNullOrEmpty(file.FilePath))
                    continue;

                foreach (var char_ in new char[] { '\\', '/' })
                {
                    var theOld = ">" + file.FilePath
                        .Replace(Path.DirectorySeparatorChar, char_) + "</file_name>";

                    var relative = GetRelativePath(file);

                    var theNew = ">" + relative + "</file_name>";

                    replacementPairs.Add((theOld, theNew));
                }
            }

            instructions.Add(new CopyWithContentsReplace(path, replacementPairs));
        }

        return instructions;
    }

    private string GetRelativePath(RuiFile file)
    {
        // Plug-in files keep their path from the packages folder, else the Plug-ins folder, minus
        // the leading separator; …/packages/Foo/foo.rui becomes packages/Foo/foo.rui. With neither
        // folder present the result is empty.
        if (RuiCache.FileLivesInPlugIn(file.FilePath))
        {
            var pathChar = Path.DirectorySeparatorChar;
            var nu_stringToSearch = $"{pathChar}packages{pathChar}";

            var index = file.FilePath.IndexOf(nu_stringToSearch);

            if (index < 0)
            {
                var rh_stringToSearch = $@"{pathChar}Plug-ins{pathChar}";
                index = file.FilePath.IndexOf(rh_stringToSearch);
            }

            if (index >= 0)
                return file.FilePath.Substring(index + 1);

            return "";
        }

        // Files under UI are flattened to UI plus the file name, dropping any subfolder.
        var uiFolder = Path.Combine(TransferSettingsUtilities.CleanedDataDirectory, "UI");
        if (file.FilePath.StartsWith(uiFolder))
            return Path.Combine("UI", Path.GetFileName(file.FilePath));

        // schemes/Scheme__name/imported_rui_files/bob.rui
        if (Path.GetDirectoryName(file.FilePath).EndsWith("imported_rui_files"))
        {
            // The scheme folder's parent is removed from the path, leaving it relative to that
            // parent.
            var schemeDirParent = Path.GetDirectoryName(FileSettings.GetSchemeFolder());

            var relativePath = file.FilePath.Replace(schemeDirParent, string.Empty);

            if (relativePath.StartsWith($@"{Path.DirectorySeparatorChar}"))
                relativePath = relativePath.Substring(1);

            return relativePath;
        }

        // Any other file maps to external plus its file name.
        return Path.Combine("external", Path.GetFileName(file.FilePath));
    }

    /// <summary>
    /// Only entries ending in settings are used, and none are removed. For each Scheme__ folder it
    /// records containers.xml and every file directly inside workspaces; the result is always true.
    /// </summary>
    public override bool Resolve(ref List<string> entries)
    {
        foreach (string entry in entries)
        {
            // Search in settings
            if (entry.EndsWith("settings"))
            {
                // Search all the schemes for containers and workspaces
                foreach (var dir in Directory.EnumerateDirectories(entry, "Scheme__*"))
                {
                    foreach (var file in Directory.EnumerateFiles(dir, "containers.xml"))
                    {
                        TruePaths.Add(file);
                    }

                    var workspaces = Path.Combine(dir, "workspaces");
                    if (Directory.Exists(workspaces))
                    {
                        foreach (var file in Directory.EnumerateFiles(workspaces))
                        {
                            TruePaths.Add(file);
                        }
                    }
                }
            }
        }

        return true;
    }
}

/// <summary>
/// Catch all class that collects anything whose path isn't matched by the other options.
/// </summary>
internal class OtherPathOptionBundle : PathOptionBundle
{
    private bool OtherPathsFound { get; set; }

    IEnumerable<PathOptionBundle> Paths { get; }

    /// <summary>
    /// The ** rule becomes [\s\S]*, matching any path, and each child rule accepts any non-empty
    /// path, so what it collects depends on exclusion against Paths.
    /// </summary>
    public OtherPathOptionBundle(IEnumerable<PathOptionBundle> paths) : base("Other", "Other items", false, "**",
        () => new PathOptionBundle(@"([\w- _]+)", "", true, @"[\s\S]+"))
    {
        Paths = paths;
    }

    /// <summary>
    /// Same scan as the base Resolve, except that an entry matched by any bundle in Paths is
    /// skipped; the result is also stored in OtherPathsFound.
    /// </summary>
    public override bool Resolve(ref List<string> entries)
    {
        int i = 0;
        bool hasfoundnewmatch = false;

        while (i < entries.Count)
        {
            var entry = entries[i];

            if (string.IsNullOrEmpty(entry))
            {
                entries.RemoveAt(i);
                continue;
            }

            i++;

            if (IsDirectoryAndIsEmpty(entry))
                continue;

            bool matchingOtherPath = false;
            foreach (var myOption in Paths)
            {
                if (myOption.MatchesPath(entry))
                {
                    matchingOtherPath = true;
                    break;
                }
            }

            if (matchingOtherPath)
                continue;

            if (!MatchesPath(entry))
                continue;

            FindChildren(entry);
            TruePaths.Add(entry);
            hasfoundnewmatch = true;

            if (!ExclusiveMatch)
                continue;

            i--;
            entries.RemoveAt(i);
        }

        OtherPathsFound = hasfoundnewmatch;
        return hasfoundnewmatch;
    }
}

/// <summary>
/// Uses a real reference to exist as a path to an option bundle.
/// </summary>
internal class LegacyOptionBundle : OptionBundle
{
    static string LegacyFileExtension => ".ini";

    public LegacyOptionBundle()
        : base($"Legacy Options ({LegacyFileExtension})", true, "Legacy Options, granular and can be imported via Options Import")
    {
    }

    /// <summary>
    /// Its Path is fixed when created: legacy plus the .ini extension, under the temporary support
    /// folder.
    /// </summary>
    public override List<ICopyInstruction> GetInstructions()
    {
        return new List<ICopyInstruction>(1) { new CreateOptionBundle() };
    }

    /// <summary>
    /// It does take a moment for the options to write to file and for it to be detectable.
    /// </summary>
    internal class CreateOptionBundle : ICopyInstruction
    {
        public string Path { get; }

        public CreateOptionBundle()
        {
            Path = System.IO.Path.Combine(TransferSettingsUtilities.TempSupportFolder, $"legacy{LegacyFileExtension}");
        }

        /// <summary>
        /// The argument is unused; the native export writes to Path, and success is judged only by
        /// whether that file then exists.
        /// </summary>
        public bool Resolve(string a)
        {
            UnsafeNativeMethods.OptionsManager_Export(Path, false);
            return File.Exists(Path);
        }
    }
}

internal partial class CustomToolbarsOptionBundle : OptionBundle
{
    /// <summary>
    /// Children are built once, from the RUI cache; files with no path, files inside plug-ins and
    /// files stored in the data directory itself are skipped.
    /// </summary>
    public CustomToolbarsOptionBundle() : base("Custom Toolbars", true, "All of your Custom RUI Files")
    {
        foreach (var file in RuiCache.GlobalInstance.Files)
        {
            if (string.IsNullOrEmpty(file.FilePath))
                continue;

            if (RuiCache.FileLivesInPlugIn(file.FilePath))
                continue;

            if (ToolbarIsInternal(file))
                continue;

            Children.Add(new CustomToolbarOptionBundle(file.FilePath));
        }
    }

    private bool ToolbarIsInternal(RuiFile file)
    {
        var supportFolder = TransferSettingsUtilities.CleanedDataDirectory;

        var externalFolder = Path.Combine(supportFolder, "external");

        // The external folder lies inside the support folder, so it is tested first; otherwise its
        // files would count as internal.
        if (file.FilePath.StartsWith(externalFolder))
        {
            // This is external. Someone would have to open their wip files
            return false;
        }

        if (file.FilePath.StartsWith(supportFolder))
        {
            // This is a user created toolbar in the normal application support directory
            return true;
        }

        return false;
    }

    public override List<ICopyInstruction> GetInstructions()
    {
        return new List<ICopyInstruction>();
    }

    public partial class CustomToolbarOptionBundle : OptionBundle
    {
        public string FilePath { get; }

        public override List<ICopyInstruction> GetInstructions()
        {
            return new List<ICopyInstruction>(1)
            {
                new ExternalFileCopy(FilePath)
            };
        }
    }
}

internal class CustomColors : PathOptionBundle
{
    static string Localization => Path.Combine(TransferSettingsUtilities.CleanedDataDirectory, "Localization");

    /// <summary>
    /// Paths are set here, not by matching: one colors.txt under Support in each Localization
    /// subfolder, added whether or not it exists.
    /// </summary>
    public CustomColors() : base("Custom Colors", "custom colors.txt", true, "NON_EXISTANT_PATH")
    {
        if (Directory.Exists(Localization))
        {
            foreach (var support in Directory.EnumerateDirectories(Localization))
                TruePaths.Add(Path.Combine(support, "Support", "colors.txt"));
        }
    }
}
