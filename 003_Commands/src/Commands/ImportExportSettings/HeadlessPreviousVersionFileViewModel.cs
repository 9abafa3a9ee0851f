using Rhino;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Resources;

namespace Commands.Commands.ImportExportSettings;

/// <summary>
/// A slim version of <see cref="PreviousVersionFileViewModel"/> without a checking mechanism
/// for folders with contents.
/// </summary>
internal sealed class HeadlessPreviousVersionFileViewModel : ViewModel
{
    private List<VersionInfoDir> VersionDirectories { get; } = GetDirectories();

    public HeadlessPreviousVersionFileViewModel()
    {
    }

    private static List<VersionInfoDir> GetDirectories()
    {
        var dirs = new List<VersionInfoDir>();

        // Scans from the earliest supported major version up to two below the running one, so the
        // current and the immediately preceding major version are never listed.
        for (var version = MigrationAssistantViewModel.EARLEST_VERSION;
             version < RhinoApp.Version.Major - 1; version++)
        {
            // Versions with no data directory are skipped, so list positions need not line up with
            // consecutive version numbers.
            if (!TransferSettingsUtilities.TryGetDirectoryForVersion(version, out var directory))
            {
                continue;
            }

            var repr = $"Rhino_{version}";

            dirs.Add(new(repr, directory, version));
        }

        return dirs;
    }

    public int SelectedIndex { get; set; }

    /// <summary>
    /// The names of the located versions.
    /// </summary>
    [RhinoStringList(0, nameof(SelectedIndex), NameProperty = "RhinoSettingsFilePath")]
    public List<string> PreviousVersions
        => VersionDirectories.Select(vd => vd.Repr)
            .ToList();

    /// <summary>
    /// The version of Rhino per tuple index selected.
    /// </summary>
    public VersionInfoDir PreviousVersionInfo
        => VersionDirectories.ElementAtOrDefault(SelectedIndex);

    public record struct VersionInfoDir(string Repr, string Directory, int Version);
}
