using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;

using Rhino;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Languages.Python;
using Rhino.Runtime.Code.Languages.Roslyn;

namespace RhinoCodePlatform.Rhino3D
{
  /// <summary>
  /// Registers the host with the script runtime: the host platform, and the scripting languages,
  /// which start on first use.
  /// </summary>
  public static class Registrar
  {
    static readonly object s_lock = new object();
    static Rhino3DPlatform s_platform;

    /// <summary>
    /// The host platform, registered once, with the local drive as the scripts' storage and the
    /// server of the host's script projects.
    /// </summary>
    public static Rhino3DPlatform RegisterPlatform()
    {
      lock (s_lock)
      {
        if (s_platform is null)
        {
          s_platform = new Rhino3DPlatform();
          RhinoCode.Platforms.Register(s_platform);
          RhinoCode.StorageSites.Register(new Rhino.Runtime.Code.Storage.Local.ConsoleFileStorageSite());
          RhinoCode.ProjectServers.Register(ProjectServerLoader.StartProjectServer());
        }
        return s_platform;
      }
    }

    /// <summary>
    /// Starts the scripting languages that match the spec (LanguageSpec.Any starts all of them),
    /// each once; with wait, returns when they are ready to build and run code.
    /// </summary>
    public static void StartScriptingLanguages(LanguageSpec spec, bool wait)
    {
      RegisterPlatform();
      lock (s_lock)
      {
        if (spec.Matches(CSharpLanguage.Identity))
          CSharpLanguage.Register(RhinoCode.Languages);
        if (spec.Matches(VBLanguage.Identity))
          VBLanguage.Register(RhinoCode.Languages);
        if (spec.Matches(LanguageSpec.Python3))
          Python3Language.Register(RhinoCode.Languages);
      }

      if (!wait)
        return;

      var languages = new[] { CSharpLanguage.Identity, VBLanguage.Identity }
        .Where(id => spec.Matches(id))
        .Select(id => RhinoCode.Languages.OfIdentity(id))
        .Where(l => l is not null)
        .Concat(RhinoCode.Languages.OfType<Python3Language>().Where(l => spec.Matches(l.Id)))
        .ToArray();
      var watch = Stopwatch.StartNew();
      while (languages.Any(l => !l.Status.IsReady) && watch.Elapsed < TimeSpan.FromSeconds(30))
        Thread.Sleep(20);
    }

    /// <summary>
    /// Reports the progress of a package restore on the command line: one line a report.
    /// </summary>
    public class RhinoRestoreProgressReporter : ProgressReporter
    {
      /// <summary>
      /// Whether reports go to the command line: when no window of the host is shown (no
      /// display), or when asked to.
      /// </summary>
      public bool IsSendingReportsToConsole { get; protected set; } = string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"));

      public override void Report(ProgressReport report)
      {
        if (report.IsComplete)
          return;
        if (!string.IsNullOrEmpty(report.Message))
          RhinoApp.WriteLine(report.Message);
      }
    }
  }
}
