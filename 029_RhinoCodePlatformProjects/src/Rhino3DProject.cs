/*
 * Describes a Rhino3D plugin project. It builds package targets from version strings and loads
 * generic icons from embedded resources. It filters commands and Grasshopper component scripts by
 * the languages the target host allows, and packages the project. Package checks the Rhino 7
 * restrictions, then takes a build snapshot from CreateBuildProject: a wiped build folder,
 * prepared libraries or archived libs, and build copies of each code. It then runs the Rhino and
 * Grasshopper 1 builders, stages their outputs and the resources, and writes a yak package.
 * Storage Write/Read use JSON with paths made relative to the project folder for files matched by
 * RHProjStorageFilter, and parse XML for files matched by RHCStorageFilter.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Xml;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Serialization.Json;
using Rhino.Runtime.Code.Storage;
using RhinoCodePlatform.GH;
using RhinoCodePlatform.GH1;
using RhinoCodePlatform.Projects.Exceptions;
using RhinoCodePlatform.Projects.Plugin;
using Yak.Helpers;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// Represents a Rhino3D plugin project.
  /// </summary>
  public partial class Rhino3DProject :
    Project<Rhino3DProjectCode, Rhino3DProjectPath, Rhino3DProjectIdentity, Rhino3DProjectSettings, ProjectLibraries, ProjectResources>
  {
    /// <summary>
    /// The assembly whose manifest resources hold the icons; its simple name prefixes every
    /// resource name built below.
    /// </summary>
    static readonly Assembly s_assembly = typeof(Rhino3DProject).Assembly;

    /// <summary>
    /// For non-legacy hosts a command in any language is accepted by GetSupportedCommandSpecs.
    /// </summary>
    protected static readonly LanguageSpec s_rhpLangSpecs_8 = LanguageSpec.Any;

    /// <summary>
    /// Assigned once in the static constructor, because it is a MultiLanguageSpec filled through
    /// Add calls.
    /// </summary>
    protected static readonly LanguageSpec s_rhpLangSpecs_7;

    protected static readonly LanguageSpec s_ghaLangSpecs_8 = LanguageSpec.Any;

    /// <summary>
    /// For legacy hosts only Python 2 component scripts pass GetComponentScripts.
    /// </summary>
    protected static readonly LanguageSpec s_ghaLangSpecs_7 = LanguageSpec.Python2;

    /// <summary>
    /// Gives the same title, host version and slug as CreateBuildTarget(7). LoadLegacyProject
    /// assigns it when the XML declares a minimum Rhino major of 7.
    /// </summary>
    protected static readonly ProjectPackageBuild s_r7Target =
      new("Rhino3D (7.*)", TARGET_APPNAME, new HostVersionSpec(7u), TargetOS.Any, TargetArchitecture.Any, "rh7");

    public const string TARGET_APPNAME = "Rhino3D";
    public const string TARGET_OS_WINDOWS = "Windows";
    public const string TARGET_OS_SLUG_WINDOWS = "win";
    public const string TARGET_OS_MACOS = "macOS";
    public const string TARGET_OS_SLUG_MACOS = "mac";
    /// <summary>
    /// Hosts whose major version is below this count as legacy: 7 is legacy, 8 is not.
    /// </summary>
    public const uint FIRST_SUPPORTED_RHINO = 8u;

    /// <summary>
    /// Cache filled by the first GetLibraryReferences call; null means not yet computed, and
    /// nothing shown here clears it.
    /// </summary>
    Tuple<ILanguageLibrary, CompileReference>[] libraryReferences;
    /// <summary>
    /// Cache filled by the first GetAssemblyReferences call, with the same null-means-unset rule.
    /// </summary>
    CompileReference[] assemblyReferences;

    public static Guid RhinoCommandsPathId { get; } = new Guid("2F194CFA-FF71-461F-B882-0C5C68A002D2");

    public static Guid GrasshopperPathId { get; } = new Guid("9A92B0F4-AC5E-4116-A5AF-17C3BA99B5A8");

    public static Guid GrasshopperComponentSourceId { get; } = new Guid("DC07F7E5-12CB-40D3-8CC3-A0F3D32C73E2");

    public static Guid GrasshopperComponentCategoryId { get; } = new Guid("54B8A584-B746-4854-BE8D-B546B582EA6D");

    public static int GH1AssemblyIconSize { get; } = 24;

    public static int GH1AssemblyCategoryIconSize { get; } = 16;

    public static int GH1CommandIconSize { get; } = 24;

    public static int GH1ComponentIconSize { get; } = 24;

    /// <summary>
    /// Combines the Grasshopper 1 and Python 2 specs so that legacy command filtering accepts
    /// either language.
    /// </summary>
    static Rhino3DProject()
    {
      var legacyCommandSpecs = new MultiLanguageSpec();
      legacyCommandSpecs.Add(ScriptSpecs.Grasshopper1);
      legacyCommandSpecs.Add(LanguageSpec.Python2);
      s_rhpLangSpecs_7 = legacyCommandSpecs;
    }

    public static bool IsLegacyHost(HostSpec host) => IsLegacyHost(host.Version);

    /// <summary>
    /// Major is compared after promotion to a common signed type, so a negative major from an
    /// unparsed version also counts as legacy.
    /// </summary>
    public static bool IsLegacyHost(HostVersionSpec hostVersion) => hostVersion.Major < FIRST_SUPPORTED_RHINO;

    /// <summary>
    /// Attempts to parse a specified version target
    /// </summary>
    /// <param name="targetSpec">Version specifier</param>
    /// <param name="buildTarget"><c>ProjectPackageBuild</c> instance if the version could be resolved.</param>
    /// <returns><c>true</c> if valid, <c>false</c> if not</returns>
    public static bool TryParseTargetSpec(string targetSpec, out ProjectPackageBuild buildTarget)
    {
      // Only the end of the string selects the OS: "8-mac" or "8 macOS" gives macOS, and "8-win"
      // gives Windows. The full string, suffix included, is still handed to HostVersionSpec for
      // the version numbers.
      if (targetSpec.EndsWith(TARGET_OS_MACOS) || targetSpec.EndsWith(TARGET_OS_SLUG_MACOS))
        return TryCreateBuildTarget(new HostVersionSpec(targetSpec), TargetOS.macOS, out buildTarget);

      if (targetSpec.EndsWith(TARGET_OS_WINDOWS) || targetSpec.EndsWith(TARGET_OS_SLUG_WINDOWS))
        return TryCreateBuildTarget(new HostVersionSpec(targetSpec), TargetOS.Windows, out buildTarget);

      // Without a recognised OS suffix the target applies to any OS.
      return TryCreateBuildTarget(new HostVersionSpec(targetSpec), out buildTarget);
    }

    /// <summary>
    /// Both overloads return false with a null target when the major is negative, which is how an
    /// unparsed version is rejected.
    /// </summary>
    public static bool TryCreateBuildTarget(HostVersionSpec versionSpec, out ProjectPackageBuild buildTarget)
    {
      buildTarget = null;

      if (versionSpec.Major < 0)
        return false;

      // A non-negative minor gives an exact target. For example 8.1 becomes "Rhino3D (8.1)" with
      // slug "rh8_1", while a missing minor (negative) gives the "8.*" form.
      if (versionSpec.Minor >= 0)
        buildTarget = CreateBuildTarget((uint)versionSpec.Major, (uint)versionSpec.Minor);
      else
        buildTarget = CreateBuildTarget((uint)versionSpec.Major);
      return true;
    }

    public static bool TryCreateBuildTarget(HostVersionSpec versionSpec, TargetOS os, out ProjectPackageBuild buildTarget)
    {
      buildTarget = null;

      if (versionSpec.Major < 0)
        return false;

      // Same minor rule as the OS-less overload, but the OS is carried into the title and slug.
      if (versionSpec.Minor >= 0)
        buildTarget = CreateBuildTarget((uint)versionSpec.Major, (uint)versionSpec.Minor, os);
      else
        buildTarget = CreateBuildTarget((uint)versionSpec.Major, os);
      return true;
    }

    /// <summary>
    ///  Create a new build target
    /// </summary>
    public static ProjectPackageBuild CreateBuildTarget(uint major)
    {
      // Example: major 8 gives title "Rhino3D (8.*)", host version 8 and slug "rh8", for any OS
      // and architecture.
      return new ProjectPackageBuild($"{TARGET_APPNAME} ({major}.*)", TARGET_APPNAME, new HostVersionSpec(major), TargetOS.Any, TargetArchitecture.Any, $"rh{major}");
    }

    public static ProjectPackageBuild CreateBuildTarget(uint major, TargetOS os)
    {
      // Every OS value other than macOS, including Any, is named and slugged as Windows. Example:
      // major 8 with macOS gives "Rhino3D (8.* - macOS)" and slug "rh8-mac".
      string osName = TargetOS.macOS == os ? TARGET_OS_MACOS : TARGET_OS_WINDOWS;
      string osSlug = TargetOS.macOS == os ? TARGET_OS_SLUG_MACOS : TARGET_OS_SLUG_WINDOWS;
      return new ProjectPackageBuild($"{TARGET_APPNAME} ({major}.* - {osName})", TARGET_APPNAME, new HostVersionSpec(major), os, TargetArchitecture.Any, $"rh{major}-{osSlug}");
    }

    public static ProjectPackageBuild CreateBuildTarget(uint major, uint minor)
    {
      // The slug joins major and minor with an underscore, so 8.1 gives "rh8_1", which keeps it
      // apart from the dotted title.
      return new ProjectPackageBuild($"{TARGET_APPNAME} ({major}.{minor})", TARGET_APPNAME, new HostVersionSpec(major, minor), TargetOS.Any, TargetArchitecture.Any, $"rh{major}_{minor}");
    }

    public static ProjectPackageBuild CreateBuildTarget(uint major, uint minor, TargetOS os)
    {
      string osName = TargetOS.macOS == os ? TARGET_OS_MACOS : TARGET_OS_WINDOWS;
      string osSlug = TargetOS.macOS == os ? TARGET_OS_SLUG_MACOS : TARGET_OS_SLUG_WINDOWS;
      // Example: 8, 1 and Windows give title "Rhino3D (8.1 - Windows)" and slug "rh8_1-win".
      return new ProjectPackageBuild($"{TARGET_APPNAME} ({major}.{minor} - {osName})", TARGET_APPNAME, new HostVersionSpec(major, minor), os, TargetArchitecture.Any, $"rh{major}_{minor}-{osSlug}");
    }

    /// <summary>
    /// Returns SVG icons only for non-legacy hosts; legacy hosts get false and a null image, and
    /// callers use the bitmap overloads instead.
    /// </summary>
    public static bool TryGetLanguageIcon(HostVersionSpec hostVersion, LanguageSpec languageSpec, out SvgSet image)
    {
      image = null;
      if (IsLegacyHost(hostVersion))
        return false;

      // Resource names are the assembly name followed by the embedded folder path, with one light
      // and one dark variant.
      string lightName = s_assembly.GetName().Name + ".Plugin.V8.Icons.generic.svg";
      string darkName = s_assembly.GetName().Name + ".Plugin.V8.Icons.generic_dark.svg";
      using (Stream lightStream = s_assembly.GetManifestResourceStream(lightName))
      using (Stream darkStream = s_assembly.GetManifestResourceStream(darkName))
      {
        // Both variants must be present. If either is missing the method returns false and image
        // stays null.
        if (lightStream is null || darkStream is null)
          return false;

        var light = new Svg(new StreamReader(lightStream).ReadToEnd());
        var dark = new Svg(new StreamReader(darkStream).ReadToEnd());
        image = new SvgSet(light, dark);
      }
      return true;
    }

    /// <summary>
    /// Picks the V7 or V8 resource folder by host age and always builds a 24 pixel bitmap.
    /// </summary>
    public static bool TryGetLanguageIcon(HostVersionSpec hostVersion, LanguageSpec languageSpec, out Bitmap bitmap)
    {
      bitmap = null;
      int version = IsLegacyHost(hostVersion) ? 7 : 8;
      string resourceName = $"{s_assembly.GetName().Name}.Plugin.V{version}.Icons.generic.png";
      using (Stream stream = s_assembly.GetManifestResourceStream(resourceName))
      {
        if (stream is null)
          return false;

        // The resource stream is copied into memory because the Bitmap constructor used here takes
        // a byte array.
        using (var memory = new MemoryStream())
        {
          stream.CopyTo(memory);
          bitmap = new Bitmap(memory.ToArray(), 24);
          return true;
        }
      }
    }

    /// <summary>
    /// Serves legacy hosts only, the opposite of the SVG overload. Example: size 16 loads
    /// "generic_16x16.png" from the V7 folder.
    /// </summary>
    public static bool TryGetLanguageIcon(HostVersionSpec hostVersion, LanguageSpec languageSpec, int size, out Bitmap bitmap)
    {
      bitmap = null;
      if (!IsLegacyHost(hostVersion))
        return false;

      string resourceName = $"{s_assembly.GetName().Name}.Plugin.V7.Icons.generic_{size}x{size}.png";
      using (Stream stream = s_assembly.GetManifestResourceStream(resourceName))
      {
        if (stream is null)
          return false;

        using (var memory = new MemoryStream())
        {
          stream.CopyTo(memory);
          bitmap = new Bitmap(memory.ToArray(), size);
        }
      }
      return true;
    }

    /// <summary>
    /// Encrypt and Decrypt delegate to StorageCharData's Base64 helpers. EncryptProject serializes
    /// to JSON before calling Encrypt, and DecryptProject runs the same steps in reverse.
    /// </summary>
    public static string Encrypt(string serialized) => StorageCharData.ToBase64(serialized);

    public static string Decrypt(string serialized) => StorageCharData.StringFromBase64Chars(serialized);

    public static string EncryptProject<TSerializable>(TSerializable project) where TSerializable : ISerializable
      => Encrypt(JsonStream.Write(project));

    public static TSerializable DecryptProject<TSerializable>(string serialized) where TSerializable : ISerializable
      => JsonStream.Read<TSerializable>(Decrypt(serialized));

    /// <summary>
    /// Standard Base64 through Convert; DecryptData throws FormatException when the input is not
    /// valid Base64.
    /// </summary>
    public static string EncryptData(byte[] data) => Convert.ToBase64String(data);

    public static byte[] DecryptData(string serialized) => Convert.FromBase64String(serialized);

    /// <summary>
    /// Stays Host.None until a host is read from storage or assigned. Package refuses to build a
    /// project in that state, and the serializer omits the key.
    /// </summary>
    public Host Host { get; protected set; } = Host.None;

    public override Rhino3DProjectIdentity Identity { get; protected set; } = new Rhino3DProjectIdentity();

    public override Rhino3DProjectSettings Settings { get; protected set; } = new Rhino3DProjectSettings();

    [DataConstructor]
    public Rhino3DProject() { }

    public Rhino3DProject(Guid id, Rhino3DProjectSettings settings) : base(id)
    {
      Settings = settings;
    }

    public Rhino3DProject(Guid id, Rhino3DProjectSettings settings, IEnumerable<Rhino3DProjectCode> codes) : base(id, codes)
    {
      Settings = settings;
    }

    protected override Rhino3DProjectCode CreateCode(ICode code) => new Rhino3DProjectCode(code);

    /// <summary>
    /// Sealed so that every path is bound to this project's Id with both flags false.
    /// </summary>
    protected sealed override Rhino3DProjectPath CreatePath(Uri uri) => new Rhino3DProjectPath(Id, uri, false, false);

    /// <summary>
    /// Gets the command language specification.
    /// </summary>
    /// <returns></returns>
    public LanguageSpec GetSupportedCommandSpecs()
    {
      // Uses the host of Settings.PackageBuild, so changing the build target changes which
      // commands GetCommands yields.
      if (!IsLegacyHost(Settings.PackageBuild.Host))
        return s_rhpLangSpecs_8;
      return s_rhpLangSpecs_7;
    }

    /// <summary>
    /// Gets the component language specifications
    /// </summary>
    /// <returns></returns>
    public LanguageSpec GetSupportedComponentSpecs()
    {
      if (!IsLegacyHost(Settings.PackageBuild.Host))
        return s_ghaLangSpecs_8;
      return s_ghaLangSpecs_7;
    }

    public IEnumerable<Rhino3DCommand> GetCommands()
    {
      LanguageSpec supportedSpecs = GetSupportedCommandSpecs();
      // Lazily yields commands whose exposure ranks below Exclude in the enum's order and whose
      // language the target host supports. The filter is re-run on each enumeration.
      foreach (Rhino3DCommand command in GetCodes().OfType<Rhino3DCommand>()
                                                   .Where(c => c.Exposure < ProjectCodeExposure.Exclude)
                                                   .Where(c => supportedSpecs.Matches(c.LanguageSpec)))
      {
        yield return command;
      }
    }

    public IEnumerable<Rhino3DCommand> GetVisibleCommands()
    {
      // Drops only the Hidden kind; TransparentAndHidden commands still pass this check.
      return GetCommands().Where(c => c.Kind != Rhino3DCommandKind.Hidden);
    }

    public IEnumerable<Rhino3DComponentSource> GetComponentSources()
    {
      // Returns every component source regardless of language; language filtering happens in
      // GetComponentScripts.
      return GetCodes().OfType<Rhino3DComponentSource>();
    }

    public IEnumerable<IScriptArchive> GetComponentScripts()
    {
      LanguageSpec supportedSpecs = GetSupportedComponentSpecs();
      foreach (Rhino3DComponentSource source in GetComponentSources())
      {
        // Each source filters its own scripts against the host-dependent spec.
        foreach (IScriptArchive script in source.GetScripts(supportedSpecs))
        {
          yield return script;
        }
      }
    }

    /// <summary>
    /// Attempts to build all assemblies for this project into a specified build path using
    /// supporting resources derived from a supplied host.
    /// </summary>
    /// <param name="host">Host to build against</param>
    /// <param name="target">Project build target with valid <see cref="ProjectPackageBuild.Host"/>.</param>
    /// <param name="progress">Progress report</param>
    /// <exception cref="ProjectBuildException">Thrown when the build cannot continue</exception>
    public override void Package(Host host, ProjectPackageBuild target, IProgress<ProgressReport> progress)
    {
      // Checked before anything else, so a project without a stored host fails before any build
      // folder is touched.
      if (Host == Host.None)
        throw new ProjectBuildException(UI.Localization.LocalizeString("Project file is saved on Rhino 8.9 or earlier. Please re-save the project in Rhino 8.11 or above", 12));

      // For Rhino 7 targets every code must be Python 2 or Grasshopper, and every library must be
      // Python 2. Otherwise the build stops here with a localized error.
      if (IsLegacyHost(target.Host))
      {
        if (GetCodes().Any(c => !LanguageSpec.Python2.Matches(c.LanguageSpec) && !ScriptSpecs.Grasshopper.Matches(c.LanguageSpec)))
          throw new ProjectBuildException(UI.Localization.LocalizeString("Rhino 7 projects can only contain Python 2 or Grasshopper commands", 13));

        if (Libraries.Any(l => !LanguageSpec.Python2.Matches(l.LanguageSpec)))
          throw new ProjectBuildException(UI.Localization.LocalizeString("Rhino 7 projects can only contain Python 2 libraries", 14));
      }

      // Progress values run from 0 to 1 across the stages of this method.
      progress.Report(new ProgressReport(0, UI.Localization.LocalizeString("Preparing project", 15), false));

      RhinoCode.Logger.Debug("Creating build project");
      // The snapshot is built first, and the hook, the build info and every builder work on it
      // rather than on this project.
      var buildProject = CreateBuildProject(host, target);
      OnBuildBegin(buildProject);

      progress.Report(new ProgressReport(0.1f, UI.Localization.LocalizeString("Preparing build path", 16), false));
      var buildInfo = new BuildInfo(host, target, buildProject);
      RhinoCode.Logger.Debug($"Plugin build version: {buildInfo.Version}");

      // The solution is written out by Create only at the end, after the yak package exists.
      var solution = new PluginSolution(buildInfo, "src");
      var packager = new PluginPackager();

      progress.Report(new ProgressReport(0.2f, UI.Localization.LocalizeString("Preparing plugin assembly", 17), false));
      var pluginBuilder = new PluginBuilder(buildInfo);
      try
      {
        RhinoCode.Logger.Debug("Building Rhino plugin");
        // The Rhino builder may also produce an auxiliary file; both files go to the package root.
        pluginBuilder.Build(solution, out BuildFile pluginFile, out BuildFile auxiliaryFile);
        packager.StageFile(buildInfo, pluginFile, PackageSite.root);
        if (auxiliaryFile is not null)
          packager.StageFile(buildInfo, auxiliaryFile, PackageSite.root);
      }
      catch (NoPluginContentException)
      {
        progress.Report(new ProgressReport(0.21f, UI.Localization.LocalizeString("The are no commands in this project. Skipping Rhino plugin.", 18), false));
      }

      progress.Report(new ProgressReport(0.5f, UI.Localization.LocalizeString("Preparing grasshopper plugin assembly", 19), false));
      var grasshopperBuilder = new PluginBuilder_Grasshopper1(buildInfo);
      try
      {
        RhinoCode.Logger.Debug("Building Grasshopper plugin");
        grasshopperBuilder.Build(solution, out BuildFile gha);
        packager.StageFile(buildInfo, gha, PackageSite.root);
      }
      catch (NoPluginContentException)
      {
        progress.Report(new ProgressReport(0.21f, UI.Localization.LocalizeString("The are no GH components in this project. Skipping Grasshopper 1 plugin.", 20), false));
      }

      // Called after both builders but before resources are staged, so overrides run before shared
      // resources are added.
      OnBuildEnd(buildProject);

      progress.Report(new ProgressReport(0.6f, UI.Localization.LocalizeString("Adding shared resources", 21), false));
      RhinoCode.Logger.Debug("Staging project resources");
      // These are the snapshot's resources, which for Rhino 7 targets are the library archives
      // made by CreateBuildResources.
      foreach (ProjectResource resource in buildProject.Resources)
      {
        packager.StageFile(buildInfo, resource);
      }

      progress.Report(new ProgressReport(0.9f, UI.Localization.LocalizeString("Creating yak package", 22), false));
      RhinoCode.Logger.Debug("Creating yak package");
      packager.PackageYak(buildInfo);
      solution.Create();

      progress.Report(new ProgressReport(1, UI.Localization.LocalizeString("Completed", 23), false));
    }

    /// <inheritdoc cref="Project{TCode,TPath,TIdentity,TSettings,TLibraries,TResources}.Publish" />
    public override Task Publish(Host host, ProjectPackageBuild build, ProjectPackageServer target, IProgress<ProgressReport> progress)
    {
      return Task.CompletedTask;
    }

    /// <summary>
    /// Called when the build project has been created and just prior to building. Useful for modify
    /// settings like assembly information.
    /// </summary>
    /// <param name="project">Project being built</param>
    protected virtual void OnBuildBegin(Rhino3DProject project) { }


    /// <summary>
    /// Called after project has been built. Useful for cleaning up build sources.
    /// </summary>
    /// <param name="project">Project being built</param>
    protected virtual void OnBuildEnd(Rhino3DProject project) { }

    /// <inheritdoc cref="Project{TCode,TPath,TIdentity,TSettings,TLibraries,TResources}.ContainsCode" />
    public override bool ContainsCode(ICode code)
    {
      // A code matches if it equals the given code, or if it has a Uri that equals the other
      // code's Uri.
      foreach (var projectCode in GetCodes())
      {
        if (projectCode.Equals(code))
          return true;
        if (projectCode.HasUri() && projectCode.EqualsUri(code))
          return true;
      }
      return false;
    }

    /// <summary>
    /// Creates a Rhino.exe compatible <see cref="Rhino3DProject"/> holding the executable,
    /// default-exposed commands of this project.
    /// </summary>
    /// <returns></returns>
    public virtual Rhino3DProject CreateRhinoProject()
    {
      // Only commands that can execute and have Expose exposure are carried over. Hidden or
      // restricted commands and component sources are left out.
      IEnumerable<Rhino3DProjectCode> commands =
        GetCodes().OfType<Rhino3DCommand>()
                  .Where(c => c.CanExecute && c.Exposure == ProjectCodeExposure.Expose);

      // The new project keeps this project's Id, settings, host and identity. Resources are
      // rebuilt relative to Base.
      return new(Id, Settings, commands)
        {
          Host = Host,
          Identity = Identity,
          Libraries = Libraries,
          Resources = CreateRelativeResources()
        };
    }

    /// <summary>
    /// Carries the same identity, host, libraries and relative resources as CreateRhinoProject, but
    /// no codes.
    /// </summary>
    public virtual Rhino3DProject CreateGrasshopper1Project()
    {
      return new(Id, Settings)
        {
          Host = Host,
          Identity = Identity,
          Libraries = Libraries,
          Resources = CreateRelativeResources()
        };
    }

    /// <summary>
    /// Computed once per instance: later calls return the first result even if pluginType or
    /// reporter differ.
    /// </summary>
    public IEnumerable<Tuple<ILanguageLibrary, CompileReference>> GetLibraryReferences(Type pluginType, ContextProgressReporter reporter)
    {
      if (libraryReferences is not null)
        return libraryReferences;

      // With no libraries an empty array is cached, so later calls also skip building.
      if (!Libraries.ToArray().Any())
      {
        libraryReferences = Array.Empty<Tuple<ILanguageLibrary, CompileReference>>();
        return libraryReferences;
      }

      var context = new LibraryBuildContext { ProgressReporter = reporter };
      // The libs cache folder sits next to the assembly that defines pluginType.
      string libsPath = PluginPackager.GetSitePath(Path.GetDirectoryName(pluginType.Assembly.Location), PackageSite.libs);
      try
      {
        // If the folder cannot be created the failure is only logged. BuildPath stays unset and
        // the libraries are still built.
        libsPath.EnsureDirectory();
        context.BuildPath = libsPath;
      }
      catch (Exception ex)
      {
        RhinoCode.Logger.Warn($"Error creating libs cache: {libsPath} | {ex}");
      }

      var references = new List<Tuple<ILanguageLibrary, CompileReference>>();
      foreach (ILanguageLibrary library in Libraries)
      {
        // A library that fails to build is logged and left out, so the result holds only the
        // libraries that built.
        if (library.TryBuild(context, out CompileReference reference, out Diagnosis diagnosis))
          references.Add(new Tuple<ILanguageLibrary, CompileReference>(library, reference));
        else
          RhinoCode.Logger.Error($"Error building project library {library} | {diagnosis}");
      }

      libraryReferences = references.ToArray();
      return libraryReferences;
    }

    /// <summary>
    /// Cached like GetLibraryReferences, so the first pluginType decides the shared path for all
    /// later calls.
    /// </summary>
    public virtual IEnumerable<CompileReference> GetAssemblyReferences(Type pluginType)
    {
      if (assemblyReferences is not null)
        return assemblyReferences;

      if (!Resources.ToArray().Any())
      {
        assemblyReferences = Array.Empty<CompileReference>();
        return assemblyReferences;
      }

      string sharedPath = PluginPackager.GetSitePath(Path.GetDirectoryName(pluginType.Assembly.Location), PackageSite.shared);
      var references = new List<CompileReference>();
      // Only library resources become references. Each is expected under the shared site path by
      // its Title, for example shared/foo.dll for Title "foo.dll".
      foreach (ProjectResource resource in Resources.Where(r => r.IsLibrary))
      {
        references.Add(CompileReference.FromPath(Path.Combine(sharedPath, resource.Title)));
      }

      assemblyReferences = references.ToArray();
      return assemblyReferences;
    }

    /// <summary>
    /// Gets a <see cref="ProjectResources"/> with project relative resources relative to the project.
    /// </summary>
    /// <returns></returns>
    protected virtual ProjectResources CreateRelativeResources()
    {
      // Each resource keeps its Id but gets a Uri of Base plus "/" plus its Title. For example,
      // Title "a.dll" becomes "{Base}/a.dll".
      ProjectResources ret = [];
      foreach (ProjectResource resource in Resources)
      {
        ret.Add(new ProjectResource(resource.Id, new Uri($"{Base}/{resource.Title}")));
      }
      return ret;
    }

    /// <summary>
    /// Creates a build project. Injects build directives during serialization.
    /// </summary>
    /// <remarks>The build project is different from this project and important
    /// concept about project state. The build project is a <b>snapshot</b> of the
    /// project and it's build state.</remarks>
    /// <param name="host">Host to build against</param>
    /// <param name="target">Target to build for</param>
    /// <returns></returns>
    protected virtual Rhino3DProject CreateBuildProject(Host host, ProjectPackageBuild target)
    {
      // MakeBuildPath deletes and recreates the target's folder, so every build starts from an
      // empty directory.
      string buildPath = MakeBuildPath(target);
      RhinoCode.Logger.Debug("Build path " + buildPath);


      // A new settings object that differs only in BuildPath, so the build folder is not written
      // into this project's settings.
      var buildSettings =
        new Rhino3DProjectSettings(Settings)
        {
          BuildPath = buildPath.ToUri()
        };


      RhinoCode.Logger.Trace($"Project host {host}");
      RhinoCode.Logger.Trace($"Project id {Id}");

      RhinoCode.Logger.Debug("Preparing build libraries");
      ProjectLibraries buildLibraries = CreateBuildLibraries(target);

      RhinoCode.Logger.Debug("Creating build resources");
      ProjectResources buildResources = CreateBuildResources(target, buildPath);

      // The snapshot shares Id and Identity with this project but has its own settings, libraries
      // and resources.
      var buildProject =
        new Rhino3DProject()
        {
          Host = host,
          Id = Id,
          Identity = Identity,
          Settings = buildSettings,
          Libraries = buildLibraries,
          Resources = buildResources
        };

      RhinoCode.Logger.Debug("Creating build commands");
      // Commands and component sources are replaced by their build forms, and other codes are
      // copied as they are. The snapshot's code list is filled directly rather than through Add.
      foreach (Rhino3DProjectCode code in GetCodes())
      {
        if (code is Rhino3DCommand command)
        {
          // A code without a Uri is logged with an empty string instead of failing.
          string commandUri = command.Uri?.ToString() ?? string.Empty;
          RhinoCode.Logger.Trace("Packing command \"" + commandUri + "\"");
          buildProject.m_codes.Add(command.CreateBuildCommand());
        }
        else if (code is Rhino3DComponentSource componentSource)
        {
          string sourceUri = componentSource.Uri?.ToString() ?? string.Empty;
          RhinoCode.Logger.Trace("Packing components \"" + sourceUri + "\"");
          buildProject.m_codes.Add(componentSource.CreateBuildComponentSource());
        }
        else
        {
          buildProject.m_codes.Add(code);
        }
      }
      return buildProject;
    }

    /// <summary>
    /// Creates a target-suitable builds snapshot of project build libraries on disk.
    /// </summary>
    /// <param name="target">Project build target</param>
    /// <returns>Prepared build libraries</returns>
    protected virtual ProjectLibraries CreateBuildLibraries(ProjectPackageBuild target)
    {
      // Rhino 7 targets get no libraries here because CreateBuildResources archives them into
      // resources instead.
      if (IsLegacyHost(target.Host))
        return new();

      var libraries = new ProjectLibraries();
      foreach (ILanguageLibrary library in Libraries)
      {
        RhinoCode.Logger.Trace("Creating source library \"" + library.Name + "\"");
        // Source libraries are used as they are, and stored libraries are converted. Any other
        // kind, or a failed conversion, is logged and dropped.
        LanguageSourceLibrary sourceLibrary = library as LanguageSourceLibrary ?? (library as LanguageStoredLibrary)?.CreateSourceLibrary();
        if (sourceLibrary is null)
          RhinoCode.Logger.Trace("Error creating source library \"" + library.Name + "\"");
        else
          libraries.Add(sourceLibrary);
      }
      return libraries;
    }

    /// <summary>
    /// Creates a target-suitable resource collection on disk for project build.
    /// </summary>
    /// <param name="buildPath">Where to pack</param>
    /// <param name="target">Build target</param>
    /// <returns></returns>
    protected virtual ProjectResources CreateBuildResources(ProjectPackageBuild target, string buildPath)
    {
      // For Rhino 7 targets each library is archived into the libs site under the build path, and
      // only the archives become resources. The project's own Resources are not included in that
      // case.
      if (IsLegacyHost(target.Host))
      {
        string libsPath = PluginPackager.GetSitePath(buildPath, PackageSite.libs);
        RhinoCode.Logger.Debug("Packing resources for Rhino 7 @ " + libsPath);
        libsPath.EnsureDirectory();

        var resources = new ProjectResources();
        foreach (ILanguageLibrary library in Libraries)
        {
          RhinoCode.Logger.Trace("Packing library \"" + library.Name + "\"");
          if (library.TryArchive(libsPath, out string archivePath))
          {
            RhinoCode.Logger.Trace("Packed library \"" + library.Name + "\" @ " + archivePath);
            resources.Add(archivePath);
          }
          else
          {
            RhinoCode.Logger.Trace("Error packing library \"" + library.Name + "\"");
          }
        }
        return resources;
      }
      // Non-Rhino 7 targets reuse the project's resources unchanged, and buildPath is not used.
      return Resources;
    }

    protected virtual string MakeBuildPath(ProjectPackageBuild target)
    {
      // The folder is the settings build path resolved against Storage, plus the target slug, for
      // example ".../rh8-win".
      string buildPath = Path.Combine(Settings.GetBuildPathAt(Storage).ToNormPath(), target.Slug);
      try
      {
        // Removing the old folder recursively keeps outputs from an earlier build out of the new
        // package. Any IO error is logged and rethrown as ProjectBuildException.
        if (Directory.Exists(buildPath))
          Directory.Delete(buildPath, true);
        Directory.CreateDirectory(buildPath);
        return buildPath;
      }
      catch (Exception ex)
      {
        RhinoCode.Logger.Error($"Error preparing build directory | {ex}");
        throw new ProjectBuildException(UI.Localization.LocalizeString("Error preparing build directory", 24));
      }
    }

    /// <inheritdoc/>
    protected override StorageData Write(StorageState currentState, StorableSerializerContext context)
    {
      // *.rhproj is our project extension
      if (BaseRhino3DProjectServer.RHProjStorageFilter.Matches(currentState.Uri))
      {
        // Paths are made relative to the folder that holds the project file.
        var projectLocation = currentState.Uri.GetParentUri();

        // A separate instance is serialized so this project keeps its absolute paths after saving.
        var serializationProject = CreateSerializationProject();
        serializationProject.Id = Id;
        serializationProject.Settings = Settings;
        serializationProject.Identity = Identity;
        serializationProject.Libraries = Libraries.ToRelativeLibraries(projectLocation);
        serializationProject.Resources = Resources.ToRelativeResources(projectLocation);
        serializationProject.Host = Host;
        // Codes are made relative, and Distinct drops any duplicates left after that conversion.
        serializationProject.m_codes = GetCodes().Select(c => (Rhino3DProjectCode)c.ToRelativeCode(projectLocation)).Distinct().ToList();

        return new StorageCharData(JsonStream.Write(serializationProject));
      }
      // Storage locations that the filter does not match are written with empty data.
      return StorageData.Empty;
    }

    /// <summary>
    /// Sets state to project from the current state using this project state settings.
    /// </summary>
    /// <param name="currentState">Current state represents serialized project.</param>
    protected override void Read(StorageState currentState)
    {
      var projectLocation = currentState.Uri.GetParentUri();

      var data = new StorageCharData(currentState.Data);

      // Loading this format replaces all state: the code list is cleared before the deserialized
      // codes are re-added with absolute paths.
      if (BaseRhino3DProjectServer.RHProjStorageFilter.Matches(currentState.Uri))
      {
        var project = DeserializeProject(data);

        Host = project.Host;
        Id = project.Id;
        Identity = project.Identity;
        Settings = project.Settings;
        Libraries = project.Libraries.ToAbsoluteLibraries(projectLocation);
        Resources = project.Resources.ToAbsoluteResources(projectLocation);
        m_codes.Clear();
        foreach (Rhino3DProjectCode projectCode in project.m_codes.Select(c => (Rhino3DProjectCode)c.ToAbsoluteCode(projectLocation)))
        {
          m_codes.Add(projectCode);
        }
      }
      else if (BaseRhino3DProjectServer.RHCStorageFilter.Matches(currentState.Uri))
      {
        LoadLegacyProject(projectLocation, data);
      }
    }

    /// <summary>
    /// Creates a new project instance for serialization.
    /// </summary>
    /// <returns></returns>
    protected virtual Rhino3DProject CreateSerializationProject() => new();

    /// <inheritdoc cref="ProjectServer{TProject,TCode,TPath,TIdentity,TSettings,TLibraries,TResources}.CreateReadOnlyFilterException(IStorageFilter)" />
    protected override ProjectReadOnlyStorageException CreateReadOnlyFilterException(IStorageFilter filter)
    {
      // The legacy format is recognised by its filter description, and saving to it is refused
      // with a message pointing to the newer format.
      if (filter.Description.Contains("*.rhc"))
        return new ProjectReadOnlyStorageException(filter, UI.Localization.LocalizeString("Can not write legacy *.rhc format. Save as *.rhproj", 30));
      return base.CreateReadOnlyFilterException(filter);
    }

    /// <summary>
    /// Deserializes a project from serialized character data.
    /// </summary>
    /// <param name="charData">Serialized data to deserialize</param>
    /// <returns>A <see cref="Rhino3DProject"/> instance.</returns>
    protected virtual Rhino3DProject DeserializeProject(StorageCharData charData)
    {
      return JsonStream.Read<Rhino3DProject>(charData.Characters);
    }

    /// <summary>
    /// Loads a legacy RhinoScriptCompiler project into this project.
    /// </summary>
    /// <param name="projectUri">Location of the project</param>
    /// <param name="data">Serialized legacy project</param>
    protected void LoadLegacyProject(Uri projectUri, StorageCharData data)
    {
      var document = new XmlDocument();
      // LoadXml throws on malformed XML before the root check runs.
      document.LoadXml(data.Characters);

      // A document without this root element is rejected with a StorageException.
      XmlNode root = document.SelectSingleNode("RhinoScriptCompilerProject");
      if (root is null)
        throw new StorageException(UI.Localization.LocalizeString("Bad RhinoScriptCompiler project format", 60));

      XmlNode pluginNode = root.SelectSingleNode("Plugin");
      XmlNode commandsNode = root.SelectSingleNode("Commands");

      if (pluginNode is not null)
      {
        XmlNode nameNode = pluginNode.SelectSingleNode("PluginName");
        if (nameNode is not null)
          Identity.Name = nameNode.InnerText;

        XmlNode descriptionNode = pluginNode.SelectSingleNode("Description");
        if (descriptionNode is not null)
          Identity.Description = descriptionNode.InnerText;

        XmlNode urlNode = pluginNode.SelectSingleNode("URL");
        if (urlNode is not null)
        {
          Uri url = urlNode.InnerText.ToUri();
          if (url is not null)
            Identity.Url = url;
        }

        XmlNode copyrightNode = pluginNode.SelectSingleNode("CopyrightMessage");
        if (copyrightNode is not null)
          Identity.Copyright = copyrightNode.InnerText;

        // Author fields default to empty strings. Publisher is replaced whenever a Plugin node
        // exists, even if none of these fields are present.
        string authorEmail = string.Empty;
        string authorName = string.Empty;
        string authorPhone = string.Empty;
        string authorAddress = string.Empty;
        string authorCountry = string.Empty;
        Uri authorWebsite = null;

        XmlNode emailNode = pluginNode.SelectSingleNode("AuthorEmail");
        if (emailNode is not null)
          authorEmail = emailNode.InnerText;

        XmlNode authorNameNode = pluginNode.SelectSingleNode("AuthorName");
        if (authorNameNode is not null)
          authorName = authorNameNode.InnerText;

        XmlNode phoneNode = pluginNode.SelectSingleNode("AuthorPhone");
        if (phoneNode is not null)
          authorPhone = phoneNode.InnerText;

        XmlNode addressNode = pluginNode.SelectSingleNode("AuthorAddress");
        if (addressNode is not null)
          authorAddress = addressNode.InnerText;

        XmlNode countryNode = pluginNode.SelectSingleNode("AuthorCountry");
        if (countryNode is not null)
          authorCountry = countryNode.InnerText;

        XmlNode websiteNode = pluginNode.SelectSingleNode("AuthorWebsite");
        if (websiteNode is not null)
        {
          Uri website = websiteNode.InnerText.ToUri();
          if (website is not null)
            authorWebsite = website;
        }

        XmlNode versionNode = pluginNode.SelectSingleNode("SemanticVersion");
        // The version is set only when the text parses; otherwise the existing version is kept.
        if (versionNode is not null && VersionNumber.TryParse(versionNode.InnerText, out VersionNumber versionNumber))
        {
          uint major = Convert.ToUInt32(versionNumber.Major);
          uint minor = Convert.ToUInt32(versionNumber.Minor);
          uint patch = Convert.ToUInt32(versionNumber.Patch);
          string prerelease = versionNumber.Prerelease;
          uint build = Convert.ToUInt32(versionNumber.Build);
          Identity.Version = new ProjectVersion(major, minor, patch, prerelease, build);
        }

        Identity.Publisher = new PublisherIdentity(authorEmail, authorName, null, authorPhone, authorAddress, authorCountry, authorWebsite);

        XmlNode minimumRhinoNode = pluginNode.SelectSingleNode("MinimumRhinoVersion");
        // System.Version throws on text it cannot parse. Only a major of 7 switches the build
        // target; any other value leaves PackageBuild unchanged.
        if (minimumRhinoNode is not null && new Version(minimumRhinoNode.InnerText).Major == 7)
          Settings.PackageBuild = s_r7Target;
      }

      if (commandsNode is not null)
      {
        XmlNodeList commandNodes = commandsNode.SelectNodes("Command");
        if (commandNodes is not null)
        {
          foreach (XmlNode commandNode in commandNodes)
          {
            XmlNode pathNode = commandNode.SelectSingleNode("Path");
            XmlNode commandNameNode = commandNode.SelectSingleNode("Name");
            XmlNode typeNode = commandNode.SelectSingleNode("Type");
            // Commands without a Path, or whose path does not form a Uri, are skipped without an
            // error.
            if (pathNode is null)
              continue;

            Uri commandUri = pathNode.InnerText.ToUri(UriKind.RelativeOrAbsolute);
            if (commandUri is null)
              continue;

            // Relative command paths are resolved against the project location passed in by Read.
            if (!commandUri.IsAbsoluteUri)
              commandUri = new Uri(projectUri, commandUri);

            string commandName = commandNameNode?.InnerText;
            Rhino3DCommandKind kind = Rhino3DCommandKind.Normal;
            // A missing or unrecognised Type value leaves the command as Normal.
            switch (typeNode?.InnerText)
            {
              case "Hidden":
                kind = Rhino3DCommandKind.Hidden;
                break;
              case "Transparent":
                kind = Rhino3DCommandKind.Transparent;
                break;
              case "TransparentAndHidden":
                kind = Rhino3DCommandKind.TransparentAndHidden;
                break;
            }

            // An empty or missing name uses the constructor without a name.
            Rhino3DCommand command = string.IsNullOrEmpty(commandName)
              ? new Rhino3DCommand(kind, commandUri)
              : new Rhino3DCommand(kind, commandUri, commandName);

            // Legacy commands detected as generic Python are pinned to Python 2.
            if (LanguageSpec.Python.Matches(command.LanguageSpec))
              command.LanguageSpec = LanguageSpec.Python2;

            Add(command);
          }
        }
      }
    }

    /// <inheritdoc cref="Serializable.Read(IReader)" />
    public override void Read(IReader reader)
    {
      // The host key is optional; when it is absent Host keeps its current value, which is
      // Host.None on a new instance.
      if (reader.TryRead("host", out Host host))
      {
        Host = host;
      }
      base.Read(reader);
    }

    /// <inheritdoc cref="Serializable.Write(IWriter)" />
    public override void Write(IWriter writer)
    {
      // Host.None is not written, so files without a host have no host key.
      if (Host != Host.None)
      {
        writer.Write("host", Host);
      }
      base.Write(writer);
    }
  }
}
