using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Storage;
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Platform {

  /// <summary>
  /// Represent a host (Rhino modeling, AutoCAD drawing, etc)
  /// </summary>
  public abstract class Platform : IPlatform {
    /// <summary>
    /// Default options
    /// </summary>
    public virtual PlatformOptions Options { get; } = new PlatformOptions();

    /// <summary>
    /// Constructor for base Platform class
    /// </summary>
    protected Platform() {
      // Status is created with this instance as owner while the derived constructor has not yet
      // run.
      Status = new PlatformStatus(this);
    }

    /// <summary>
    /// Get the ID of the platform.
    /// </summary>
    public abstract PlatformIdentity Id { get; }

    public abstract IPlatformDocument ActiveDocument { get; }

    /// <summary>
    /// Callers see only the interface view. Derived platforms drive progress through the protected
    /// PlatformStatus.
    /// </summary>
    IPlatformStatus IPlatform.Status =>Status;
    protected PlatformStatus Status { get; }



    /// <summary>
    /// Gets the platform package matching the given package spec
    /// </summary>
    public abstract bool TryGetPackage(PackageSpec pkgSpec, out PlatformPackage package);

    /// <summary>
    /// Gets the platform-specific packages used during compilation
    /// </summary>
    public abstract IEnumerable<PlatformPackage> GetPackages();

    /// <summary>
    /// Get platform-specific compile declarations
    /// </summary>
    public abstract IEnumerable<CompileGuard> GetCompileGuards(TargetFramework framework, BuildKind buildKind);

    /// <summary>
    /// Get platform-specific references to include during compilation
    /// </summary>
    public abstract IEnumerable<CompileReference> GetReferences(TargetFramework framework);

    /// <summary>
    /// Get platform-specific library/asset extension filters for include during compilation
    /// </summary>
    public abstract IEnumerable<IStorageExtensionFilter> GetReferenceFilters();

    /// <summary>
    /// Get platform-specific editor libraries for inclusion during code files
    /// </summary>
    public abstract IEnumerable<EditorLibrary> GetEditorLibraries();

    /// <summary>
    /// Get platform-specific converters for parsing values during an invoke
    /// </summary>
    public abstract IEnumerable<IParamValueConverter> GetConverters();

    #region Output

    public abstract IDebugControls CreateDebugControls();

    public abstract void Write(string text);

    /// <summary>
    /// The line break is Environment.NewLine, so on Windows "a" is written as "a\r\n".
    /// </summary>
    public void WriteLine(string text) {
      Write(text + Environment.NewLine);
    }

    public abstract void WriteError(string text);

    /// <summary>
    /// Default false, so PlatformRegistry.InspectError goes on to ask the next platform.
    /// </summary>
    public virtual bool InspectError(CodeReference reference, Exception exception) {
      return false;
    }

    public abstract void Pause(PauseContext context);

    public abstract void Resume();

    #endregion

    #region Events

    public event PlatformEventHandler Loaded;
    public event PlatformEventHandler Idle;
    public event PlatformEventHandler Unloaded;
    public event PlatformExceptionHandler Errored;

    #endregion

    /// <summary>
    /// Status tracker whose StatusChanged event is raised after the base handling of every state
    /// change. The owning platform is the sender, not the tracker.
    /// </summary>
    protected sealed class PlatformStatus : ProgressStatus<IPlatform>, IPlatformStatus {
      public event PlatformStatusEventHandler StatusChanged;
      public PlatformStatus(IPlatform platform) : base(platform) { }
      protected override void OnStateChanged(ProgressChangedEventArgs args) {
        base.OnStateChanged(args);
        StatusChanged?.Invoke(this.m_owner, args);
      }
    }

    #region Event Hookups

    public virtual ITelemetry Telemetry { get; }

    protected void OnLoaded() { Loaded?.Invoke(this); }
    protected void OnIdle() { Idle?.Invoke(this); }
    protected void OnUnloaded() {
      // The step is opened at 0 progress before Unloaded handlers run and closed after they
      // return. Progress listeners therefore see the whole unload bracketed.
      Status.BeginStep($"Platform \"{Id}\" unloading", 0f);
      Unloaded?.Invoke(this);
      Status.EndStep($"Platform \"{Id}\" unloaded");
    }
    protected void OnErrored(PlatformErrorArgs args) { Errored?.Invoke(this, args); }

    #endregion
  }
}
