/*
 * Holds a project's build output path, tests path, package build target and package server, and
 * saves them. Setters replace null with the defaults set on the fields. Write leaves out a path
 * that fails IsValidUri and a target that is still at its default. Read keeps the current value
 * for any key it does not find, so values that were left out come back as defaults.
 */
using System;
using System.Linq;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Threading;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectSettings : ISerializable
  {
    #region Properties
    
    /// <summary>
    /// Relative URI shared by all instances, used as both the initial value of BuildPath and the
    /// replacement for null.
    /// </summary>
    public static Uri DefaultBuildPath { get; } = new("build/", UriKind.Relative);
    
    #endregion
    
    #region Members

    protected Uri m_buildPath = DefaultBuildPath;
    protected Uri m_testsPath = StorageExtensions.EmptyUri;
    protected ProjectPackageBuild m_target = ProjectPackageBuild.Any;
    protected ProjectPackageServer m_server = ProjectPackageServer.None;

    #endregion

    #region Constructors

    [DataConstructor]
    public ProjectSettings() { }
    
    /// <summary>
    /// publishTarget feeds PackageServer. Both values go through the setters, so null arguments
    /// become Any and None.
    /// </summary>
    public ProjectSettings(
      ProjectPackageBuild buildTarget,
      ProjectPackageServer publishTarget)
    {
      PackageBuild = buildTarget;
      PackageServer = publishTarget;
    }

    public ProjectSettings(ProjectSettings settings)
    {
      BuildPath = settings.BuildPath;
      TestsPath = settings.TestsPath;
      PackageBuild = settings.PackageBuild;
      PackageServer = settings.PackageServer;
    }

    #endregion

    #region Properties

    /// <summary>
    /// False when the path is null or IsValidUri rejects it; Write uses these checks to decide
    /// whether to save each path.
    /// </summary>
    public bool HasBuildPath => m_buildPath?.IsValidUri() ?? false;
    
    public bool HasTestsPath => m_testsPath?.IsValidUri() ?? false;
    
    public Uri BuildPath 
    { 
      get => m_buildPath; 
      set => m_buildPath = value ?? DefaultBuildPath; 
    }
    
    public Uri TestsPath   
    { 
      get => m_testsPath; 
      set => m_testsPath = value ?? StorageExtensions.EmptyUri; 
    }
    
    public ProjectPackageBuild PackageBuild    
    { 
      get => m_target; 
      set => m_target = value ?? ProjectPackageBuild.Any; 
    }
    
    public ProjectPackageServer PackageServer    
    {
      get => m_server; 
      set => m_server = value ?? ProjectPackageServer.None; 
    }

    #endregion

    #region ISerializable support

    public virtual void Read(IReader reader)
    {
      // Paths are stored as strings and converted with ToUri. A missing key, or a string that
      // gives no URI, keeps the current value.
      if (reader.TryReadString("buildPath", out var buildPath))
        if (buildPath.ToUri() is { } uri)
          BuildPath = uri;
      
      if (reader.TryReadString("testsPath", out var testsPath))
        if (testsPath.ToUri() is { } uri)
          TestsPath = uri;

      // The buildTarget key is tried first, then packageBuild. Write saves only packageBuild, so
      // either spelling reads back. publishTarget and packageServer are paired the same way.
      if (reader.TryRead("buildTarget", out ProjectPackageBuild buildTarget) ||
          reader.TryRead("packageBuild", out buildTarget))
        PackageBuild = buildTarget;

      if (reader.TryRead("publishTarget", out ProjectPackageServer publishTarget) ||
          reader.TryRead("packageServer", out publishTarget))
        PackageServer = publishTarget;
    }

    public virtual void Write(IWriter writer)
    {
      if (HasBuildPath)
        writer.WriteUri("buildPath", BuildPath);

      if (HasTestsPath)
        writer.WriteUri("testsPath", TestsPath);
      
      // Targets at Any or None are skipped; Read then leaves the defaults in place.
      if (PackageBuild != ProjectPackageBuild.Any)
        writer.Write("packageBuild", PackageBuild);

      if (PackageServer != ProjectPackageServer.None)
        writer.Write("packageServer", PackageServer);
    }

    #endregion

  }
}
