/*
 * Host platform that the code runtime runs inside. It has an identity, options and a progress
 * status, and raises Loaded, Idle, Unloaded and Errored events. It writes output and errors and
 * inspects exceptions against a code reference. It pauses and resumes with a PauseContext and
 * creates debug controls. It gives the active document and supplies packages, compile guards,
 * references, reference filters, editor libraries, parameter converters and telemetry.
 */
using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Logging;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform;

public delegate void PlatformEventHandler(IPlatform platform);

/// <summary>
/// Errored handlers receive the platform together with PlatformErrorArgs describing the error.
/// </summary>
public delegate void PlatformExceptionHandler(IPlatform platform, PlatformErrorArgs args);

public interface IPlatform
{
    PlatformIdentity Id { get; }

    PlatformOptions Options { get; }

    IPlatformStatus Status { get; }

    event PlatformEventHandler Loaded;

    event PlatformEventHandler Idle;

    event PlatformEventHandler Unloaded;

    event PlatformExceptionHandler Errored;

    #region Logging

    void Write(string text);

    void WriteLine(string text);

    void WriteError(string text);

    #endregion

    /// <summary>
    /// Takes the code reference and the exception and returns a bool from the platform's
    /// inspection.
    /// </summary>
    bool InspectError(CodeReference reference, Exception exception);

    void Pause(PauseContext context);

    void Resume();

    /// <summary>
    /// Gets the document with focus.
    /// </summary>
    IPlatformDocument ActiveDocument { get; }

    bool TryGetPackage(PackageSpec pkgSpec, out PlatformPackage package);

    IEnumerable<PlatformPackage> GetPackages();

    /// <summary>
    /// Compile guards are chosen per target framework and build kind, while references are chosen
    /// per target framework only.
    /// </summary>
    IEnumerable<CompileGuard> GetCompileGuards(TargetFramework framework, BuildKind buildKind);

    IEnumerable<CompileReference> GetReferences(TargetFramework framework);

    IEnumerable<IStorageExtensionFilter> GetReferenceFilters();

    IEnumerable<EditorLibrary> GetEditorLibraries();

    IEnumerable<IParamValueConverter> GetConverters();

    IDebugControls CreateDebugControls();

    ITelemetry Telemetry { get; }
}
