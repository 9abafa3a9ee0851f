/*
 * Copies built files and project resources into the build folder, either at its root or in a libs
 * or shared subfolder, then zips the folder into a package. Files must be staged before PackageYak
 * runs, because the package holds whatever is in the build folder at that moment, plus a manifest
 * generated from the project identity. The package path depends only on the BuildInfo, so a
 * rebuild replaces the earlier package.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Storage;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// Stages the files of a plug-in package in the build folder and packs them into a package
  /// (a zip archive with a manifest.yml, the *.yak format).
  /// </summary>
  public sealed class PluginPackager
  {
    public const string SOURCE_FOLDER = "src";

    /// <summary>
    /// The root site is the folder itself; any other site is a subfolder named after the enum
    /// value, so libs maps to BuildPath/libs.
    /// </summary>
    public static string GetSitePath(string rootPath, PackageSite site)
      => site == PackageSite.root ? rootPath : Path.Combine(rootPath, site.ToString());

    public void StageFile(BuildInfo buildInfo, BuildFile file, PackageSite site)
    {
      string sitePath = GetSitePath(buildInfo.BuildPath, site);
      Directory.CreateDirectory(sitePath);
      string target = Path.Combine(sitePath, file.Name);
      // A file already at its target is not copied, since copying a file onto itself would fail;
      // any other file at the target is overwritten.
      if (!string.Equals(Path.GetFullPath(file.Path), Path.GetFullPath(target), StringComparison.Ordinal))
        File.Copy(file.Path, target, true);
    }

    /// <summary>
    /// A resource of the project goes to the shared folder.
    /// </summary>
    public void StageFile(BuildInfo buildInfo, ProjectResource resource)
    {
      string path = resource.Uri.ToNormPath();
      // A resource missing on disk fails the build, naming the resource and the path that was
      // checked.
      if (!File.Exists(path))
        throw new ProjectBuildException($"Resource \"{resource.Title}\" is missing ({path})");
      StageFile(buildInfo, new BuildFile(path), PackageSite.shared);
    }

    /// <summary>
    /// The package file's path: name-version-target.yak in the build folder.
    /// </summary>
    public static string GetPackagePath(BuildInfo buildInfo)
      => Path.Combine(buildInfo.BuildPath, $"{buildInfo.Name.ToLowerInvariant()}-{buildInfo.Version}-{buildInfo.Target.Slug}.yak");

    public void PackageYak(BuildInfo buildInfo)
    {
      // For example, a build named "MyTools" at version "1.0.0" gives mytools-1.0.0-<target
      // slug>.yak.
      string packagePath = GetPackagePath(buildInfo);
      // Opening a zip in Create mode fails when the file already exists, so an earlier package is
      // deleted first.
      if (File.Exists(packagePath))
        File.Delete(packagePath);

      var root = new DirectoryInfo(buildInfo.BuildPath);
      using var archive = ZipFile.Open(packagePath, ZipArchiveMode.Create);
      foreach (var file in root.GetFiles("*", SearchOption.AllDirectories))
      {
        // Entry names are relative to the build folder and use '/' separators, so
        // BuildPath/libs/a.dll is stored as "libs/a.dll".
        string relative = file.FullName.Substring(root.FullName.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, '/');
        // Generated sources under src and any package files are left out, so the package never
        // contains itself or an earlier package.
        if (relative.StartsWith(SOURCE_FOLDER + "/") || relative.EndsWith(".yak"))
          continue;
        archive.CreateEntryFromFile(file.FullName, relative);
      }

      var manifest = archive.CreateEntry("manifest.yml");
      // The manifest is written as UTF-8 without a byte order mark.
      using var writer = new StreamWriter(manifest.Open(), new UTF8Encoding(false));
      writer.Write(CreateManifest(buildInfo));
    }

    static string CreateManifest(BuildInfo buildInfo)
    {
      var identity = buildInfo.Project.Identity;
      var text = new StringBuilder();
      text.AppendLine($"name: {buildInfo.Name.ToLowerInvariant()}");
      text.AppendLine($"version: {buildInfo.Version}");
      // Authors, description and url are written only when the identity has them; name and version
      // are always written.
      if (!string.IsNullOrEmpty(identity.Publisher?.Name))
        text.AppendLine($"authors:\n- {identity.Publisher.Name}");
      if (!string.IsNullOrEmpty(identity.Description))
        text.AppendLine($"description: {identity.Description}");
      if (identity.Url is not null)
        text.AppendLine($"url: {identity.Url}");
      return text.ToString();
    }
  }
}
