/*
 * Implements the shared behaviour of a script in some language: it owns the script's text,
 * parameters, compile references, libraries, environ, diagnostics and storage, and drives its
 * build, run, debug and profile cycles. Every execution path follows the same order: begin a
 * context in the tracker under m_trackerLock, then on the first context save and restore packages
 * and open streams, then PreExec, Execute, PostExec, and finally end the context. Compilation is
 * serialized through m_cacheLock. A lazily computed Signature and two package caches are expired
 * by change hooks that the nested sets (text, params, references, libraries) call back on this
 * object. Loading, storing and staging go through one serializer and are gated by set-once
 * permissions.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Execution.Profiling;
using Rhino.Runtime.Code.Inspection;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Testing;
using Rhino.Runtime.Code.Text;
using Path = System.IO.Path;


namespace Rhino.Runtime.Code
{
  // Exception rethrow: https://docs.microsoft.com/en-us/visualstudio/debugger/managing-exceptions-with-the-debugger?view=vs-2019&viewFallbackFrom=vs-2017#visual-studio-debug-behavior-in-exception-rethrow-scenarios
  public abstract class Code : ICode, ISerializable, IEquatable<ICode>, IComparable<ICode>, IStorable, IEquatable<Code>
  {
    #region Identity

    public Guid Id { get; set; }
    public ILanguage Language { get; }
    /// <summary>
    /// Uses the specs the language reports for this particular code when it can query them, and
    /// otherwise falls back to the language's bare id.
    /// </summary>
    LanguageSpec ICode.LanguageSpec
    {
      get
      {
        return Language.TryQuerySpecs(this, out var specs)
          ? specs
          : Language.Id;
      }
    }

    #endregion

    #region Abstract members

    /// <summary>
    /// Subclasses supply these steps. Build reaches Compile through CompileTryFinally. Run, Debug
    /// and Profile call Execute or ExecuteAsync between PreExec and PostExec. BeginStreams and
    /// EndStreams are reached only through BeginContextStreams and EndContextStreams, on the first
    /// and last active context, and are skipped when the context has ExclusiveStreams.
    /// </summary>
    protected abstract void BeginStreams(RunContext context);
    protected abstract void EndStreams(RunContext context);
    protected abstract void BeginTrace(IExecTracer tracer);
    protected abstract void EndTrace();
    /// <summary>
    /// Build returns at once when IsCached(context) is true. PreExec compiles again when the
    /// context's cache policy is the default or when this returns false.
    /// </summary>
    public abstract bool IsCached();
    public abstract bool IsCached(BuildContext context);
    public abstract void ExpireCache();
    protected abstract void Compile(BuildContext context);
    protected abstract void Execute(RunContext context);
    protected abstract Task ExecuteAsync(RunContext context);

    /// <summary>
    /// Runs the script's body between the call and return frames a traced run (profile, debug) records.
    /// </summary>
    protected static void TraceRun(IExecTracer tracer, RunContext context, ExecFrameId frameId, Action run)
    {
      // The tracer may be null, in which case run simply executes. The call frame is traced before
      // run starts and the return frame after it completes, both under the calling thread's id,
      // with an empty code reference and no exception. An exception thrown by run propagates
      // before the return frame is traced.
      var threadId = new ExecThreadId(Thread.CurrentThread);
      tracer?.Trace(new ExecFrameWithScope(context.Id, threadId, frameId, CodeReference.Empty, ExecEvent.Call, ExecException.Empty));
      run();
      tracer?.Trace(ExecFrame.OnReturn(context.Id, threadId, frameId, CodeReference.Empty, ExecException.Empty));
    }

    #endregion

    #region Clone

    /// <inheritdoc />
    public Code Clone()
    {
      // Builds a fresh code through the language from the current text. It copies the explicit
      // title field directly rather than going through Title, so no TitleSet event fires and a
      // storage-derived title is not frozen into the clone. Parameters are rebuilt into new sets
      // owned by the clone, so their change events reach the clone and not this instance. Storage,
      // diagnostics, libraries, references, debug controls and profiler are not copied. Assigning
      // Environ goes through its setter, which expires the clone's signature and package caches.
      var clone = Language.CreateCode((string) Text);
      clone.m_setTitle            = m_setTitle;
      clone.StorageTitlePrevails  = StorageTitlePrevails;
      clone.Environ               = Environ;

      clone.Inputs                = clone.CreateInputParamSet(Inputs);
      clone.Outputs               = clone.CreateOutputParamSet(Outputs);

      return clone;
    }

    /// <inheritdoc />
    public Code Clone(Guid id)
    {
      // Same as Clone(), then overwrites the clone's Id with the given one.
      var code = Clone();
      code.Id = id;
      return code;
    }

    #endregion

    #region SetUriOthers

    /// <summary>
    /// Loading through Load(IStorage) reads the other code's storage into this code and then adopts
    /// that storage, which raises StorageSet and may reset the title. Nothing happens when the
    /// other code has no URI.
    /// </summary>
    public void SetUri(ICode code)
    {
      if (code.HasUri())
        this.Load(code.Uri.GetStorage());
    }
    public void SetTitle(ICode code)
    {
      if (code.HasTitle())
        this.Title = code.Title;
    }
    public void SetDescription(ICode code)
    {
      if (code.HasDescription())
        this.Description = code.Description;
    }
    /// <summary>
    /// Text is copied only when the other code has text and this code's text container is writable.
    /// A read-only container is skipped silently instead of throwing.
    /// </summary>
    public void SetText(ICode code)
    {
      if (code.HasText() && !Text.IsReadOnly)
        Text.Set(code.Text);
    }

    /// <summary>
    /// Each set is copied only when the other code has values for it, so an empty side leaves the
    /// current parameters untouched.
    /// </summary>
    public void SetParams(ICode code)
    {
      SetInputs(code);
      SetOutputs(code);
    }
    public void SetInputs(ICode code)
    {
      if (code.HasInputs())
        Inputs.Set(code.Inputs);
    }
    public void SetOutputs(ICode code)
    {
      if (code.HasOutputs())
        Outputs.Set(code.Outputs);
    }

    #endregion

    #region Equals

    public static bool operator !=(Code left, Code right) => !(left == right);
    /// <summary>
    /// Null-safe equality: two nulls are equal, and otherwise the comparison goes through the
    /// virtual Equals(Code) with its storage-first rules.
    /// </summary>
    public static bool operator ==(Code left, Code right)
    {
      if (left is null) return right is null;
      return left.Equals(right);
    }
    public virtual int CompareTo(ICode other)
    {
      if (other is null) return 1;
      // A code without an explicit title sorts before any titled one, and two untitled codes
      // compare equal. Otherwise the other side is compared by its effective Title.
      var otherUntitled = other is Code otherCode && string.IsNullOrEmpty(otherCode.m_setTitle);
      if (string.IsNullOrEmpty(m_setTitle))
        return otherUntitled ? 0 : -1;
      if (otherUntitled)
        return 1;
      // string.CompareTo compares with the current culture. A titled code is compared against the
      // other's effective Title, which for an untitled non-Code ICode is whatever that
      // implementation returns.
      return m_setTitle.CompareTo(other.Title);
    }
    /// <summary>
    /// Equality is decided at the first level both sides share. If both have storage, the storage
    /// URI and contents are compared. Otherwise, if both have stage storage, those are compared.
    /// Otherwise the texts are compared. A stored code compared with an unstored one therefore
    /// falls through to the stage storage comparison.
    /// </summary>
    public virtual bool Equals(Code other)
    {
      if (ReferenceEquals(this, other)) return true;
      if (other is null) return false;
      if (HasStorage && other.HasStorage) return 
        Storage.Equals   (other.Storage,    StorageComparison.UriAndContents);
      else if (StageStorage != null
            && other.StageStorage != null) return 
          StageStorage.Equals(other.StageStorage, StorageComparison.UriAndContents);
      return this.EqualsText(other);
    }
    /// <summary>
    /// Uses the non-short-circuit &amp; operator, so language, text and URI are all evaluated even
    /// after one of them fails. The language is matched against the other's LanguageSpec, and the
    /// text and URI must both be equal.
    /// </summary>
    public virtual bool Equals(ICode other)
    {
      if (ReferenceEquals(this, other)) return true;
      if (other is null) return false;
      return
        Language.Id.Matches(other.LanguageSpec)
      & this.EqualsText(other)
      & this.EqualsUri (other);
    }
    /// <summary>
    /// The Code test comes first so that another Code instance is judged by the storage and stage
    /// rules, not by the ICode rules.
    /// </summary>
    public override bool Equals(object obj)
    {
      if (obj is null) return false;
      if (ReferenceEquals(this, obj)) return true;
      return 
        (obj is Code other && Equals(other)) ||
        (obj is ICode code && Equals(code));
    }
    /// <summary>
    /// The hash depends only on the language id, so it stays stable when text, title or storage
    /// change. Every code of one language lands in the same hash bucket.
    /// </summary>
    public override int GetHashCode() => Language.Id.GetHashCode();
    public override string ToString()
    {
      // Falls back to the Id when Title comes back empty, for example from a storage whose title
      // is empty. With no storage and no explicit title, Title already yields DefaultTitle.
      var title = string.IsNullOrEmpty(Title) ? Id.ToString() : Title;
      // Stored codes show the quoted title followed by " @ " and the URI. Unstored codes show only
      // the quoted title.
      return HasStorage
        ? $"\"{title}\" @ {Uri}"
        : $"\"{title}\"";
    }

    #endregion

    #region Signature & ExpireSignature et. all

    /// <summary>
    /// An empty string marks the signature as expired. The next read of Signature recomputes it.
    /// </summary>
    protected string m_currentSig = string.Empty;
    /// <summary>
    /// Concatenates the signatures of text, inputs, outputs, libraries and references with the
    /// environ id, then hashes the result through StorageCharData.ComputeSignature. The hash is
    /// recomputed only after ExpireSignature clears it. Text, parameter, reference, library and
    /// environ changes all reach ExpireSignature through their hooks; title and description changes
    /// do not.
    /// </summary>
    public virtual string Signature
    {
      get
      {
        if (string.IsNullOrEmpty(m_currentSig))
        {
          var sb = new StringBuilder();
          sb.Append(Text?.Signature ?? string.Empty);
          sb.Append(Inputs?.Signature ?? string.Empty);
          sb.Append(Outputs?.Signature ?? string.Empty);
          sb.Append(Libraries?.Signature ?? string.Empty);
          sb.Append(References?.Signature ?? string.Empty);
          sb.Append(Environ?.Id ?? string.Empty);
          m_currentSig = StorageCharData.ComputeSignature(sb.ToString());
        }
        return m_currentSig;
      }
    }
    protected void ExpireSignature() => m_currentSig = string.Empty;


    /// <summary>
    /// A text edit may change the package directives, so only the parsed entry cache is dropped and
    /// the restored set is kept. GetRestoreStatus then compares the signature of the freshly parsed
    /// entries with the signature of the restored set, so an edit that leaves the directives
    /// unchanged still reports Current and avoids a second restore.
    /// </summary>
    protected void ExpireSignatureAndRestoreEntriesCache()
    {
      ExpireRestoreEntriesCache();
      ExpireSignature();
    }
    /// <summary>
    /// Environ, library and text-reference changes drop both caches. The next restore then runs
    /// whatever the directives say.
    /// </summary>
    protected void ExpireSignatureAndRestoreCache()
    {
      ExpireRestoreCache();
      ExpireSignature();
    }

    #endregion

    #region .ctor

    /// <summary>
    /// m_trackerLock serializes the begin and end bookkeeping of run, debug and profile contexts
    /// across threads. m_cacheLock is held while compiling, so only one compile runs at a time per
    /// code.
    /// </summary>
    protected readonly object m_trackerLock = new object();
    protected readonly object m_cacheLock = new object();

    /// <summary>
    /// The sets are created through virtual factories called from this constructor, so a subclass
    /// override runs before the subclass constructor body has set its own fields. Text comes first
    /// because later members may read it. The environ is assigned to the field directly, so no
    /// EnvironSet event fires and no cache is expired during construction.
    /// </summary>
    protected Code(ILanguage language)
    {
      if (language == null)
        throw new ArgumentNullException(nameof(language));

      Id          = Guid.NewGuid();
      Language    = language;
      Text        = CreateTextContainer();
      Diagnostics = CreateDiagnosticsSet();
      Inputs      = CreateInputParamSet();
      Outputs     = CreateOutputParamSet();
      References  = CreateReferenceSet();
      Libraries   = CreateLanguageLibrarySet();
      This        = CreateSelf();
      // StageStorage & Permissions initialized option
      m_environ   = CreateEnviron();
      m_contexts  = CreateContextTracker();
    }

    #endregion

    #region Serialization

    public void Read(IReader reader)
    {
      // An empty id in the stream is replaced by a new Guid, so a deserialized code never keeps
      // Guid.Empty. Write stores nothing but the id.
      var id = reader.ReadGuid("id");
      if(id != Guid.Empty)
        Id = id;
      else
        Id = Guid.NewGuid();
    }

    public void Write(IWriter writer)
    {
      writer.WriteGuid("id", Id);
    }

    #endregion

    #region Description

    public event CodeEventHandler<DescriptionSetEventArgs> DescriptionSet;
    /// <summary>
    /// Null is stored as the empty string. DescriptionSet fires only when the value actually
    /// changes; the field is updated first, so handlers already read the new value while the args
    /// carry the old one.
    /// </summary>
    public string Description
    {
      get { return m_description; }
      set
      {
        var oldVal = Description;
        var newVal = value ?? string.Empty;
        if(!newVal.Equals(m_description))
        {
          m_description = newVal;
          OnDescriptionSet(new DescriptionSetEventArgs(oldVal));
        }
      }
    }
    protected string m_description = string.Empty;
    protected virtual void OnDescriptionSet(DescriptionSetEventArgs args)
      => DescriptionSet?.Invoke(this, args);
    public class DescriptionSetEventArgs : PropertySetEventArgs<string>
    {
      public DescriptionSetEventArgs(string prev) : base(prev) { }
    }

    #endregion

    #region Diagnostics

    public DiagnosticsSet Diagnostics { get; }
    protected virtual DiagnosticsSet CreateDiagnosticsSet() => new DiagnosticsSet(this);
    protected virtual void OnDiagnosticsChanged() { }
    /// <summary>
    /// Forwards every change of the diagnostic set to the owning code's OnDiagnosticsChanged hook
    /// first, then to the Changed event.
    /// </summary>
    public class DiagnosticsSet : DiagnosticSet
    {
      protected readonly Code m_code;
      public event CodeEventHandler Changed;
      public DiagnosticsSet(Code code) => m_code = code;
      public DiagnosticsSet(Code code, IEnumerable<Diagnostic> diagnostics)
        : base(diagnostics) => m_code = code;
      protected override void OnSetChanged()
      {
        base.OnSetChanged();
        m_code.OnDiagnosticsChanged();
        Changed?.Invoke(m_code);
      }
    }

    #endregion

    #region Edit

    /// <summary>
    /// The base code offers no editor: CanEdit returns false and Edit returns null for every widget
    /// type until a subclass overrides them.
    /// </summary>
    public virtual bool CanEdit<TWidget>() where TWidget : class => false;
    public virtual ITextEditor Edit<TWidget>
    (
      EditorOptions options,
      EditorTheme   theme
    ) where TWidget : class => null;

    #endregion

    #region Environ

    public event CodeEventHandler<EnvironSetEventArgs> EnvironSet;
    /// <inheritdoc />
    public event CodeEventHandler<PackagesEventArgs> PackagesRestored;


    /// <inheritdoc />
    public bool HasEnviron => Environ != null;


    protected IEnviron m_environ; // cached
    /// <inheritdoc />
    public IEnviron Environ
    {
      get => m_environ;
      // Interfaces cannot overload ==, so this is a reference check, and assigning the same
      // instance does nothing. A new environ expires the signature, which includes the environ id,
      // and both package caches, then raises EnvironSet with the previous value.
      set
      {
        if (m_environ == value)
          return;
      
        var prevEnviron = m_environ;
        m_environ       = value;
        
        ExpireSignatureAndRestoreCache();
        OnEnvironSet(new EnvironSetEventArgs(prevEnviron));
      }
    }

    protected virtual void OnEnvironSet(EnvironSetEventArgs args) => EnvironSet?.Invoke(this, args);

    public enum RestoreStatus { Expired, Current, }

    /// <summary>
    /// Current restore status
    /// </summary>
    public virtual RestoreStatus RestoredStatus => GetRestoreStatus(out _);

    public class EnvironSetEventArgs : PropertySetEventArgs<IEnviron>
    {
      public EnvironSetEventArgs(IEnviron prev) : base(prev)
      { }
    }

    /// <summary>
    /// m_entriesCache holds the directives parsed from text and references. m_restoreCache holds
    /// the packages restored for this code's own directives. Both are null when expired.
    /// </summary>
    protected PackageSpecEntrySet m_entriesCache;        // cached
    protected CompilePackageSet m_restoreCache; // cached
    public virtual CompilePackageSet QueryPackages()
    {
      var options = new BuildOptions {PathResolver = CreatePathResolverWithStorage()};
      return QueryPackages(options);
    }

    /// <summary>
    /// Returns the restored set when there is one. Otherwise it asks the parsed entries which
    /// packages they resolve to, using the resolver derived from options, without restoring
    /// anything.
    /// </summary>
    public virtual CompilePackageSet QueryPackages(BuildOptions options)
      => m_restoreCache ?? QueryPackageSpecEntries().QueryPackages(this, CreatePathResolverWithStorage(options));

    public virtual IEnumerable<IPackage> RestorePackages()
    {
      return RestorePackages(CreatePathResolverWithStorage());
    }

    public virtual IEnumerable<IPackage> RestorePackages(IProgress<ProgressReport> progress)
    {
      return RestorePackages(CreatePathResolverWithStorage(), progress);
    }

    public virtual IEnumerable<IPackage> RestorePackages(BuildOptions options)
    {
      return RestorePackages(CreatePathResolverWithStorage(options));
    }

    public virtual IEnumerable<IPackage> RestorePackages(BuildOptions options, IProgress<ProgressReport> progress)
    {
      return RestorePackages(CreatePathResolverWithStorage(options), progress);
    }

    /// <summary>
    /// When the status is Current, the cached restore set is returned, or an empty sequence when
    /// there is none, as happens with no environ. When Expired, PreferBasePathResolution is forced
    /// to false, so CreatePathResolverWithStorage(options) hands back the given resolver unchanged
    /// and it is not chained behind the storage directory.
    /// </summary>
    public virtual IEnumerable<IPackage> RestorePackages(IPathResolver resolver)
    {
      if (resolver is null) throw new ArgumentNullException(nameof(resolver));

      switch (GetRestoreStatus(out var entrySet))
      {
        case RestoreStatus.Current:
          return m_restoreCache ?? Enumerable.Empty<IPackage>();

        case RestoreStatus.Expired:
        default:
        {
          var options = new BuildOptions 
          { 
            PathResolver = resolver,
            PreferBasePathResolution = false
          };
          return RestorePackages(entrySet, options);
        }
      }
    }

    /// <summary>
    /// Same as the overload above but reports progress. A null progress is rejected here, whereas
    /// the core restore method accepts null.
    /// </summary>
    public virtual IEnumerable<IPackage> RestorePackages(IPathResolver resolver, IProgress<ProgressReport> progress)
    {
      if (resolver is null) throw new ArgumentNullException(nameof(resolver));
      if (progress is null) throw new ArgumentNullException(nameof(progress));

      switch (GetRestoreStatus(out var entrySet))
      {
        case RestoreStatus.Current:
          return m_restoreCache ?? Enumerable.Empty<IPackage>();

        case RestoreStatus.Expired:
        default:
        {
          var options = new BuildOptions
          {
            PathResolver = resolver,
            PreferBasePathResolution = false
          };
          return RestorePackages(entrySet, options, progress);
        }
      }
    }

    public virtual void RestoreEnviron()
    {
      // The text's exec specs may name an environ id. If that id resolves, it is used; otherwise
      // the language's shared environ is used. Assigning an instance that differs from the current
      // one expires the signature and both package caches.
      var environ = Text.GetExecSpecs().TryGetEnvironId(out var environId) && TryCreateEnviron(environId, out var parsed)
        ? parsed
        : CreateEnviron();
      Environ = environ;
    }


    /// <summary>
    /// Null when the language has no environs. GetRestoreStatus then reports Current and no restore
    /// takes place.
    /// </summary>
    protected virtual IEnviron CreateEnviron() => Language.Environs?.Shared;
    /// <summary>
    /// Parses the directives once and keeps them until text, reference, library or environ changes
    /// clear the cache.
    /// </summary>
    protected virtual PackageSpecEntrySet QueryPackageSpecEntries() =>
      m_entriesCache = m_entriesCache ?? Text.QueryPackageSpecs().Entries;

    protected IEnumerable<IPackage> RestorePackages
    (
      PackageSpecEntrySet entrySet,
      BuildOptions        options,
      IProgress<ProgressReport> progress = null
    )
    {
      // Runs before m_restoreCache is filled. A changed environ clears the caches in its setter,
      // so running this after the assignment below would discard the freshly restored set.
      RestoreEnviron();

      var hasProgress = progress is not null;
      var resolver        = CreatePathResolverWithStorage(options);
      // Libraries restore with the same resolver as the script, but they build into the library
      // set's BuildPath.
      var libOptions      = new LibraryBuildOptions(options) 
      {
        PathResolver = resolver,
        BuildPath    = Libraries.BuildPath
      };

      // A HashSet, so a package needed by both the script and a library appears once.
      // m_restoreCache keeps only the script's own packages, while the returned set and the event
      // also carry library packages.
      var restored = new HashSet<IPackage>();
      if(hasProgress)
        m_restoreCache = entrySet.RestorePackages(this, resolver, progress);
      else
        m_restoreCache = entrySet.RestorePackages(this, resolver);

      restored.UnionWith(m_restoreCache);
      foreach (var library in Libraries)
      {
        if(hasProgress)
          restored.UnionWith(library.RestorePackages(libOptions, progress));
        else
          restored.UnionWith(library.RestorePackages(libOptions));
      }

      // The target framework is derived from the options and the restored packages, and the
      // reference assemblies for it are ensured before listeners learn of the restore.
      NuGetEnvirons.EnsureReferenceAssemblies(BuildOptions.GetTargetFramework(this, options.TargetFramework, m_restoreCache));

      OnRestoredPackages(new PackagesEventArgs(restored));
      return restored;
    }
    /// <summary>
    /// An environ already registered under the id is reused before a new one is created. A failure
    /// during creation is logged and reported as false rather than thrown. The method also returns
    /// false when the language has no environs.
    /// </summary>
    protected bool TryCreateEnviron(string environId, out IEnviron environ)
    {
      environ = null;
      var environs = Language.Environs;
      if (environs is not null)
      {
        var shared = environs.OfIdentity(environId);
        if (shared is not null)
        {
          environ = shared;
          return true;
        }
        
        try
        {
          environ = environs.CreateEnviron(environId);
          return true;
        }
        catch (Exception e)
        {
          RhinoCode.Logger.Error($"Error creating environ | {e}");
        }
      }
      return false;
    }
    /// <summary>
    /// With no environ the status is Current and entrySet stays null, so callers must not restore
    /// in that case. With an environ, a missing restore cache compares as a null signature against
    /// the parsed entries' signature; on a mismatch the parsed entries are handed out for the
    /// restore.
    /// </summary>
    protected RestoreStatus GetRestoreStatus(out PackageSpecEntrySet entrySet)
    {
      entrySet = null;
      if (Environ is not null)
      {
        var entries = QueryPackageSpecEntries();
        if (entries.Signature == m_restoreCache?.Signature)
          return RestoreStatus.Current;
        else
        {
          entrySet = entries;
          return RestoreStatus.Expired;
        }
      }
      return RestoreStatus.Current;
    }
    protected void ExpireRestoreEntriesCache()
    {
      m_entriesCache = null;
    }
    protected void ExpireRestoreCache()
    {
      m_entriesCache = null;
      m_restoreCache = null;
    }
    protected virtual void OnRestoredPackages(PackagesEventArgs args)
      => PackagesRestored?.Invoke(this, args);
    #endregion

    #region Context & Tracker

    /// <summary>
    /// Tracks which contexts are open. Build, run, debug and profile all begin and end their
    /// contexts here, and group locks are recorded here as well.
    /// </summary>
    protected readonly ICodeContextTracker m_contexts;

    /// <summary>
    /// True while any context is open, which includes a build in progress, since Build also begins
    /// a context.
    /// </summary>
    public bool IsExecuting => m_contexts.HasContext;
    public IContextTracker ContextTracker => m_contexts;
    protected virtual ICodeContextTracker CreateContextTracker() => new ContextTrackerByThread();

    protected interface ICodeContextTracker : IContextTracker
    {
      new BuildContext CurrentContext { get; }
      void Begin(BuildContext context, out bool first, bool exclusive = false);
      void End(ContextIdentity contextId, out bool last);
      void BeginGroupLock(BuildKind kind, ContextIdentity groupId);
      void EndGroup(BuildKind kind);
      bool IsLockedFor(BuildKind kind);
      bool IsLockedFor(BuildKind kind, out ContextIdentity groupId);
      void ThrowIfNotLockedFor(BuildKind kind);
    }
    
    /// <summary>
    /// Uses a ThreadLocal&lt;BuildContext&gt; to control context state.
    /// </summary>
    protected sealed class ContextTrackerByThread : ContextTracker, ICodeContextTracker
    {
      private readonly object _lockedContextSync = new object();
      private readonly ThreadLocal<BuildContext> _context = new ThreadLocal<BuildContext>();
      private ContextIdentity _firstId = ContextIdentity.Empty;
      private ContextIdentity _groupId = ContextIdentity.Empty;

      private int _contextCounter;
      private bool _exclusive;
      private BuildKind? _groupBuildKind;

      public override bool HasContext => _contextCounter > 0;

      /// <summary>
      /// Resolution order: the calling thread's context, then the locked group's id if a group is
      /// locked, then the id of the context that opened the current batch.
      /// </summary>
      public override ContextIdentity CurrentContextId => _context.Value?.Id ?? 
        (_groupBuildKind.HasValue ? _groupId : _firstId);

      public BuildContext CurrentContext => _context.Value;

      /// <summary>
      /// Throws while an exclusive context (a build) is open. first is true only on the 0-to-1
      /// transition: with the counter at 0, a Begin makes it 1 and reports first, and a second
      /// concurrent Begin makes it 2 and reports false. That first flag decides who saves code,
      /// restores packages and opens streams.
      /// </summary>
      public void Begin(BuildContext context, out bool first, bool exclusive = false)
      {
        if (_exclusive)
          throw new ExclusiveContextException(context.Id);

        _exclusive = exclusive;
        _context.Value = context;
        first = (1 == Interlocked.Increment(ref _contextCounter));
        if (first) _firstId = context.Id;
      }

      /// <summary>
      /// Only a thread whose own slot holds a context with this id can end it; any other call
      /// throws PrivateContextException. last is true when the counter drops back to 0, which is
      /// when callers close streams and tracers.
      /// </summary>
      public void End(ContextIdentity contextId, out bool last)
      {
        if (_context.Value?.Id == contextId)
        {
          last = Interlocked.Decrement(ref _contextCounter) == 0;
          _context.Value = null;
          _exclusive = false;
          if (_firstId == contextId)
            _firstId = ContextIdentity.Empty;
        }
        else throw new PrivateContextException(contextId);
      }

      /// <summary>
      /// Records the group kind and id, replacing any earlier group without checking. Callers run
      /// ThrowIfNotLockedFor first.
      /// </summary>
      public void BeginGroupLock(BuildKind kind, ContextIdentity groupId)
      {
        lock (_lockedContextSync)
        {
          _groupBuildKind = kind;
          _groupId = groupId;
        }
      }

      /// <summary>
      /// Clears the group only when the kind matches, so ending a Run group leaves a Debug group in
      /// place.
      /// </summary>
      public void EndGroup(BuildKind kind)
      {
        lock (_lockedContextSync)
        {
          if (kind == _groupBuildKind)
          {
            _groupId = ContextIdentity.Empty;
            _groupBuildKind = null;
          }
        }
      }

      public bool IsLockedFor(BuildKind kind)
      {
        lock (_lockedContextSync)
          return _groupBuildKind is { } bKind && kind == bKind;
      }

      public bool IsLockedFor(BuildKind kind, out ContextIdentity groupId)
      {
        lock (_lockedContextSync)
        {
          groupId = null;
          if (_groupBuildKind is { } bKind && kind == bKind)
          {
            groupId = _groupId;
            return true;
          }
          return false;
        }
      }

      /// <summary>
      /// Passes when no group is locked or when the locked group has this kind. Throws only when a
      /// group of another kind holds the lock: with a Debug group locked, a call for Run throws
      /// RunGroupExistsException carrying Debug and that group's id.
      /// </summary>
      public void ThrowIfNotLockedFor(BuildKind kind)
      {
        lock (_lockedContextSync)
          if (_groupBuildKind is { } bKind && bKind != kind)
            throw new RunGroupExistsException(bKind, _groupId);
      }
    }

    #endregion

    #region Build

    /// <summary>
    /// Building needs the language to be ready; subclasses may add conditions.
    /// </summary>
    public virtual bool CanBuild => Language.Status.IsReady;

    /// <summary>
    /// Swallows every exception, so a failed build only shows as false.
    /// </summary>
    public bool TryBuild(BuildContext context)
    {
      try
      {
        Build(context);
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// A CompileException is handed back as is. Any other failure is wrapped into a
    /// CompileException carrying a single RCODE_EXEC03 error diagnostic with the original message.
    /// </summary>
    public bool TryBuild(BuildContext context, out CompileException exception)
    {
      exception = null;
      try
      {
        Build(context);
        return true;
      }
      catch (CompileException ex)
      {
        exception = ex;
      }
      catch (Exception ex)
      {
        IEnumerable<Diagnostic> diagnostics = new Diagnosis(new Diagnostic("RCODE_EXEC03", DiagnosticSeverity.Error, ex.Message));
        exception = new CompileException(diagnostics);
      }
      return false;
    }

    /// <summary>
    /// Same mapping as above, but the diagnosis is returned without the exception around it.
    /// </summary>
    public bool TryBuild(BuildContext context, out Diagnosis diagnosis)
    {
      diagnosis = null;
      try
      {
        Build(context);
        return true;
      }
      catch (CompileException ex)
      {
        diagnosis = ex.Diagnosis;
      }
      catch (Exception ex)
      {
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC03", DiagnosticSeverity.Error, ex.Message));
      }
      return false;
    }

    /// <summary>
    /// Goes through BuildBinary, which ignores the cache check and fails with NotSupportedException
    /// unless a subclass overrides CompileSource.
    /// </summary>
    public bool TryBuild(BuildContext context, out SourceBinary binary)
    {
      binary = null;
      try
      {
        binary = BuildBinary(context);
        return true;
      }
      catch { }
      return false;
    }

    public bool TryBuild(BuildContext context, out SourceBinary binary, out CompileException exception)
    {
      binary = null;
      exception = null;
      try
      {
        binary = BuildBinary(context);
        return true;
      }
      catch (CompileException ex)
      {
        exception = ex;
      }
      catch (Exception ex)
      {
        IEnumerable<Diagnostic> diagnostics = new Diagnosis(new Diagnostic("RCODE_EXEC03", DiagnosticSeverity.Error, ex.Message));
        exception = new CompileException(diagnostics);
      }
      return false;
    }

    public bool TryBuild(BuildContext context, out SourceBinary binary, out Diagnosis diagnosis)
    {
      binary = null;
      diagnosis = null;
      try
      {
        binary = BuildBinary(context);
        return true;
      }
      catch (CompileException ex)
      {
        diagnosis = ex.Diagnosis;
      }
      catch (Exception ex)
      {
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC03", DiagnosticSeverity.Error, ex.Message));
      }
      return false;
    }

    /// <summary>
    /// Skips everything when the context is already cached. The context begins as exclusive, so
    /// while this build is open any other Begin on the tracker throws. Begin happens before the
    /// try, so a refused Begin never reaches End. Only the first context saves the code and
    /// restores packages.
    /// </summary>
    public void Build(BuildContext context)
    {
      if (IsCached(context))
        return;

      m_contexts.Begin(context, out var first, true);
      try
      {
        if (first)
          SaveAndRestorePackages(context, this);
        CompileTryFinally(context);
      }
      finally
      {
        m_contexts.End(context.Id, out _);
      }
    }

    /// <summary>
    /// Unlike Build there is no cache check, and compilation waits on m_cacheLock instead of
    /// sharing another thread's compile.
    /// </summary>
    public SourceBinary BuildBinary(BuildContext context)
    {
      m_contexts.Begin(context, out var first, true);
      try
      {
        if (first)
          SaveAndRestorePackages(context, this);
        return CompileSourceTryFinally(context);
      }
      finally
      {
        m_contexts.End(context.Id, out _);
      }
    }

    private void CompileTryFinally(BuildContext context)
    {
      // When another thread holds the lock, this call waits until that compile finishes and then
      // returns without compiling again. Monitor locks are re-entrant, so the thread already
      // holding the lock still compiles.
      var locked = Monitor.TryEnter(m_cacheLock);
      if (!locked)
      {
        lock (m_cacheLock) { }
        return;
      }

      try
      {
        context.Profiler?.BeginStep(BuildContext.BUILD_STEP);
        Compile(context);
        context.Profiler?.EndStep(BuildContext.BUILD_STEP);
      }
      finally
      {
        Monitor.Exit(m_cacheLock);
      }
    }

    private SourceBinary CompileSourceTryFinally(BuildContext context)
    {
      // Blocks until the lock is free and then always compiles, in contrast to CompileTryFinally.
      lock (m_cacheLock)
      {
        context.Profiler?.BeginStep(BuildContext.BUILD_STEP);
        var binary = CompileSource(context);
        context.Profiler?.EndStep(BuildContext.BUILD_STEP);
        return binary;
      }
    }

    private void BeginContextStreams(RunContext context)
    {
      // A context with exclusive streams manages its own streams, so the code's stream hooks are
      // skipped in both directions.
      if (context.ExclusiveStreams)
        return;
      BeginStreams(context);
    }

    private void EndContextStreams(RunContext context)
    {
      if (context.ExclusiveStreams)
        return;
      EndStreams(context);
    }

    #endregion

    #region Run

    public virtual bool CanRun
    {
      get
      {
        // Execution needs the language's execute capability, readiness and CanBuild. If the text
        // names a platform spec, at least one registered platform must also pass it.
        var canRun = Language.Capabilities.CanExecute && Language.Status.IsReady && CanBuild;
        if (Text.GetExecSpecs().TryGetPlatformSpec(out var platformSpec))
          canRun &= RhinoCode.Platforms.WherePasses(platformSpec).Any();
        return canRun;
      }
    }

    protected static RunContext CreateContext(string runId) => new RunContext(runId, true, true);

    /// <summary>
    /// For example "Run Script (Untitled)" for an unstored code without an explicit title.
    /// </summary>
    protected string GetDefaultRunId() => $"Run Script ({Title})";

    /// <summary>
    /// Takes the Run group lock without opening a context; contexts are opened later, run by run. A
    /// nameless group id is rejected, as is a group of another kind already holding the lock.
    /// </summary>
    internal void BeginRun(ContextIdentity groupId)
    {
      if (string.IsNullOrEmpty(groupId.Name))
        throw new BadRunGroupNameException();

      m_contexts.ThrowIfNotLockedFor(BuildKind.Run);
      m_contexts.BeginGroupLock(BuildKind.Run, groupId);
    }

    internal void BeginRun(RunContext context)
    {
      // A run may proceed inside a Debug group only while the debug controls are disconnected; a
      // null DebugControls counts as disconnected. Outside a Debug group, a lock held by another
      // kind of group rejects the run.
      if (m_contexts.IsLockedFor(BuildKind.Debug, out var groupId))
      {
        var debugState = DebugControls?.State ?? DebugControlsState.Disconnected;
        if (DebugControlsState.Disconnected != debugState)
          throw new RunGroupExistsException(BuildKind.Run, groupId);
      }
      else
        m_contexts.ThrowIfNotLockedFor(BuildKind.Run);

      // Not exclusive, so several runs can be open at once. Only the first one saves, restores and
      // opens streams.
      m_contexts.Begin(context, out var first);
      try
      {
        if (first)
        {
          SaveAndRestorePackages(context, this);
          BeginContextStreams(context);
        }
      }
      catch
      {
        // Unwinds the context that was just begun, closes streams if it was the last one, and
        // rethrows the original exception.
        m_contexts.End(context.Id, out var last);
        if (last)
          EndContextStreams(context);
        throw;
      }
    }

    /// <summary>
    /// Swallows every exception and reports only success or failure.
    /// </summary>
    public bool TryRun()
    {
      try
      {
        Run();
        return true;
      }
      catch { }
      return false;
    }

    public bool TryRun(out ExecuteException exception)
    {
      exception = null;
      try
      {
        Run();
        return true;
      }
      catch (ExecuteException ex)
      {
        exception = ex;
      }
      catch (Exception ex)
      {
        // A failure already shaped as ExecuteException is returned unchanged; anything else is
        // wrapped with its message.
        exception = new ExecuteException(ex.Message, ex);
      }
      return false;
    }

    public bool TryRun(string runId)
    {
      try
      {
        Run(runId);
        return true;
      }
      catch { }
      return false;
    }

    public bool TryRun(string runId, out ExecuteException exception)
    {
      exception = null;
      try
      {
        Run(runId);
        return true;
      }
      catch (ExecuteException ex)
      {
        exception = ex;
      }
      catch (Exception ex)
      {
        exception = new ExecuteException(ex.Message, ex);
      }
      return false;
    }

    public bool TryRun(RunContext context)
    {
      try
      {
        Run(context);
        return true;
      }
      catch { }
      return false;
    }

    public bool TryRun(RunContext context, out ExecuteException exception)
    {
      exception = null;
      try
      {
        Run(context);
        return true;
      }
      catch (ExecuteException ex)
      {
        exception = ex;
      }
      catch (Exception ex)
      {
        // Any exception that is not already an ExecuteException goes through Throw, the same path
        // used for errors raised during execution, so exit and debug-stop exceptions are
        // recognized.
        exception = Throw(context, ex);
      }
      return false;
    }

    public bool TryRun(RunContext context, out Diagnosis diagnosis)
    {
      diagnosis = null;
      try
      {
        Run(context);
        return true;
      }
      catch (ExecuteException ex)
      {
        // An execution error becomes an RCODE_EXEC04 diagnostic pointing at this code's URI and
        // the position carried by the exception. Other exceptions get the same code but no
        // location.
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC04", DiagnosticSeverity.Error, ex.Message,
          new CodeReference(Uri, ex.Position)));
      }
      catch (Exception ex)
      {
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC04", DiagnosticSeverity.Error, ex.Message));
      }
      return false;
    }

    public RunResult TryRunGetResult() => TryRunGetResult(CreateContext(GetDefaultRunId()));

    public RunResult TryRunGetResult(string runId) => TryRunGetResult(CreateContext(runId));

    /// <summary>
    /// Only ExecuteException is turned into an errored result; any other exception type propagates
    /// to the caller.
    /// </summary>
    public RunResult TryRunGetResult(RunContext context)
    {
      try
      {
        Run(context);
        return RunResult.OK(context.Id, BuildKind.Run);
      }
      catch (ExecuteException ex)
      {
        return RunResult.Errored(context.Id, BuildKind.Run, ex);
      }
    }

    public TimedRunResult TryRunGetTimedResult(RunContext context)
    {
      // The measured time covers the whole run, including context bookkeeping and any save or
      // package restore done on the first context.
      var sw = new Stopwatch();
      sw.Start();
      var result = TryRunGetResult(context);
      var time = sw.Elapsed;
      sw.Stop();
      return new TimedRunResult(result, time);
    }

    public void Run() => Run(GetDefaultRunId());

    public void Run(string runId) => Run(CreateContext(runId));

    public void Run(RunContext context)
    {
      // Begin and end are serialized against other threads through m_trackerLock, while execution
      // itself runs outside the lock so that several runs can overlap.
      lock (m_trackerLock)
      {
        context.Profiler?.BeginStep(RunContext.RUN_STEP);
        BeginRun(context);
      }

      PlatformDocumentState docState = null;
      try
      {
        // Inspectors see a context once. When InspectBefore returns false the run is cancelled;
        // the return sits inside the try, so the finally still ends the context and the document
        // state.
        if (!context.Inspected && Inspector.Inspectors?.InspectBefore(this, context) == false)
          return;

        docState = PreExec(context);
        Execute(context);
        PostExec(context);

        if (!context.Inspected)
          Inspector.Inspectors?.InspectAfter(this, context);
      }
      catch (Exception ex)
      {
        // Throw normalizes the exception into an ExecuteException. The output stream is flushed
        // before the error is written, and the converted exception, not the original, is thrown.
        var exception = Throw(context, ex);
        if (!context.Inspected)
          Inspector.Inspectors?.InspectException(this, context, exception);
        WriteException(context, exception);
        throw exception;
      }
      finally
      {
        // Marking the context as inspected here means rerunning the same context object skips
        // every inspector hook.
        context.Inspected = true;
        lock (m_trackerLock)
        {
          EndRun(context);
          context.Profiler?.EndStep(RunContext.RUN_STEP);
        }
        // Ends the document undo context that PreExec began. This happens after the tracker
        // context has ended.
        PostExecFinally(context, docState);
      }
    }

    /// <summary>
    /// Async counterparts of the TryRun overloads: every exception is swallowed and becomes false.
    /// </summary>
    public async Task<bool> TryRunAsync()
    {
      try
      {
        await RunAsync();
        return true;
      }
      catch { }
      return false;
    }

    public async Task<bool> TryRunAsync(string runId)
    {
      try
      {
        await RunAsync(runId);
        return true;
      }
      catch { }
      return false;
    }

    public async Task<bool> TryRunAsync(RunContext context)
    {
      try
      {
        await RunAsync(context);
        return true;
      }
      catch { }
      return false;
    }

    public Task<RunResult> TryRunGetResultAsync() => TryRunGetResultAsync(CreateContext(GetDefaultRunId()));

    public Task<RunResult> TryRunGetResultAsync(string runId) => TryRunGetResultAsync(CreateContext(runId));

    /// <summary>
    /// Only ExecuteException becomes an errored result; any other exception propagates.
    /// </summary>
    public async Task<RunResult> TryRunGetResultAsync(RunContext context)
    {
      try
      {
        await RunAsync(context);
        return RunResult.OK(context.Id, BuildKind.Run);
      }
      catch (ExecuteException ex)
      {
        return RunResult.Errored(context.Id, BuildKind.Run, ex);
      }
    }

    public async Task<TimedRunResult> TryRunGetTimedResultAsync(RunContext context)
    {
      var sw = new Stopwatch();
      sw.Start();
      var result = await TryRunGetResultAsync(context);
      var time = sw.Elapsed;
      sw.Stop();
      return new TimedRunResult(result, time);
    }

    public Task RunAsync() => RunAsync(GetDefaultRunId());

    public Task RunAsync(string runId) => RunAsync(CreateContext(runId));

    public async Task RunAsync(RunContext context)
    {
      // C# does not allow await inside a lock, so begin and end take m_trackerLock separately and
      // the awaited execution runs outside it.
      lock (m_trackerLock)
      {
        context.Profiler?.BeginStep(RunContext.RUN_STEP);
        BeginRun(context);
      }

      PlatformDocumentState docState = null;
      try
      {
        if (!context.Inspected && Inspector.Inspectors?.InspectBefore(this, context) == false)
          return;

        docState = PreExec(context);
        await ExecuteAsync(context);
        PostExec(context);

        if (!context.Inspected)
          Inspector.Inspectors?.InspectAfter(this, context);
      }
      catch (Exception ex)
      {
        var exception = Throw(context, ex);
        if (!context.Inspected)
          Inspector.Inspectors?.InspectException(this, context, exception);
        WriteException(context, exception);
        throw exception;
      }
      finally
      {
        context.Inspected = true;
        lock (m_trackerLock)
        {
          EndRun(context);
          context.Profiler?.EndStep(RunContext.RUN_STEP);
        }
        PostExecFinally(context, docState);
      }
    }

    /// <summary>
    /// Closes the streams when the last open context ends.
    /// </summary>
    internal void EndRun(RunContext context)
    {
      m_contexts.End(context.Id, out var last);
      if (last)
        EndContextStreams(context);
    }

    /// <summary>
    /// Releases the Run group lock taken by BeginRun(ContextIdentity).
    /// </summary>
    internal void EndRun()
    {
      m_contexts.EndGroup(BuildKind.Run);
    }

    private PlatformDocumentState PreExec(RunContext context)
    {
      // The platform is the first one that passes the text's platform spec, with PlatformSpec.Any
      // when the text names none. Context options declared in the text are merged into the
      // context.
      var execSpecs = Text.GetExecSpecs();
      var platform = RhinoCode.Platforms.WherePasses(execSpecs.GetPlatformSpecOrDefault(PlatformSpec.Any)).FirstOrDefault();
      if (execSpecs.TryGetContextOptions(out var contextOptions))
        context.Options.Merge(contextOptions);

      // Replaces both parameter sets with ones derived from the context's values. New sets are
      // created rather than mutated, so no change hook runs and the signature must be expired
      // explicitly here.
      if (context.AutoApplyParams)
      {
        Inputs = CreateInputParamSet(GetParams(context.Inputs));
        Outputs = CreateOutputParamSet(GetParams(context.Outputs));
        ExpireSignature();
      }

      // Compiles when the cache policy is the default or when the code is not cached for this
      // context. Compilation must come before the inputs are marshalled, which depends on the
      // built code.
      if (context.CachePolicy == default || !IsCached(context))
        CompileTryFinally(context);

      // Inputs are converted and marshalled into the code before the EXEC_STEP profiling step
      // begins; PostExec ends that step.
      context.Inputs.ConvertAndMarsh(this);
      context.Profiler?.BeginStep(RunContext.EXEC_STEP);

      PlatformDocumentState docState = null;
      // When undo should be recorded, the active document must accept a context for this run id,
      // otherwise the run is refused. A null document skips undo recording entirely.
      if (context.RecordDocumentUndo)
      {
        var document = platform.ActiveDocument;
        if (document is not null && !document.TryBeginContext(context.Id, out docState))
          throw new ExecuteException("Platform document not ready before execute");
      }
      return docState;
    }

    private void PostExec(RunContext context)
    {
      context.Profiler?.EndStep(RunContext.EXEC_STEP);
      // Output values are converted and marshalled back after the EXEC_STEP step has ended.
      context.Outputs.ConvertAndMarsh(this);
    }

    private void PostExecFinally(RunContext context, PlatformDocumentState docState)
    {
      if (docState is null)
        return;

      // A refusal from the document to end the undo context surfaces as an ExecuteException.
      if (context.RecordDocumentUndo && !docState.TryEndContext(context.Id))
        throw new ExecuteException("Platform document not ready after execute");
    }

    private static void WriteException(RunContext context, ExecuteException exception)
    {
      // Pending script output is flushed first so that it appears before the exception text
      // written to the context.
      if (context.OutputStream is not null && context.OutputStream.CanWrite)
        context.OutputStream.Flush();
      context.TryWriteException(exception);
    }

    #endregion

    #region Debug

    protected IDebugControls m_debugControls;

    public event CodeEventHandler<DebugControlsSetEventArgs> DebugControlsSet;
    public IDebugControls DebugControls
    {
      get => m_debugControls;
      // Controls cannot be swapped while a Debug group holds the lock or while the current
      // controls are attached. The event fires when the value goes from null to something, or from
      // one instance to a different instance or null; assigning null over null raises nothing.
      set
      {
        if (m_contexts.IsLockedFor(BuildKind.Debug))
          throw new ExecuteException("Can not change debug controls while code is being debugged");
          
        var debugState = m_debugControls?.TracerState;
        if (TracerState.Attached == debugState)
          throw new ExecuteException("Can not change debug controls while existing debug controls is connected");
          
        var prevDebugControls = m_debugControls;
        m_debugControls = value;
        HasDebugControls = m_debugControls is not null;
        if (prevDebugControls is null && value is not null
          || prevDebugControls is not null && prevDebugControls != value)
          OnDebugControlsChanged(new DebugControlsSetEventArgs(prevDebugControls));
      }
    }


    /// <summary>Test whether this instance is debuggable and if it is,
    /// control actions can be made with the <see cref="DebugControls"/>.</summary>
    public bool HasDebugControls { get; private set; }

    /// <summary>Gets a value indicating whether this instance can debug.</summary>
    public virtual bool CanDebug => Language.Capabilities.CanTrace && CanRun &&
      HasDebugControls && DebugControls.Breakpoints.HasActive(this);
    

    /// <summary>
    /// Attaches tracing, starts the group in the controls and takes the Debug group lock, but only
    /// when the controls are detached. If they are already attached, the group lock is not taken. A
    /// nameless group and missing controls are rejected.
    /// </summary>
    internal void BeginDebug(ContextIdentity groupId)
    {
      if (string.IsNullOrEmpty(groupId.Name))
        throw new BadRunGroupNameException();
      
      if (DebugControls is null)
        throw new NoDebugControlsException();

      m_contexts.ThrowIfNotLockedFor(BuildKind.Debug);
      if (TracerState.Detached == DebugControls.TracerState)
      {
        BeginTrace(DebugControls);
        DebugControls.Attach(Id);
        DebugControls.BeginContextGroup(groupId);
        m_contexts.BeginGroupLock(BuildKind.Debug, groupId);
      }
    }

    internal void BeginDebug(DebugContext context)
    {
      if (DebugControls is null)
        throw new NoDebugControlsException();
        
      if (context.BuildKind != BuildKind.Debug)
        throw new InvalidBuildKindException(BuildKind.Debug, context.BuildKind);
  
      m_contexts.ThrowIfNotLockedFor(BuildKind.Debug);
      // The context must be of kind Debug and no other kind of group may hold the lock. Only the
      // first context saves, restores, opens streams and attaches the tracer if it is detached;
      // every context is announced to the controls.
      m_contexts.Begin(context, out var first);
      try
      {
        if (first)
        {
          SaveAndRestorePackages(context, this);
          BeginContextStreams(context);
          
          if (TracerState.Detached == DebugControls.TracerState)
          {
            BeginTrace(DebugControls);
            DebugControls.Attach(Id);
          }
        }
        DebugControls.BeginContext(context.Id);
      }
      catch
      {
        // Reverses the begin steps: the context ends in the controls and the tracker. If it was
        // the last context, the controls detach and tracing and streams close before the exception
        // is rethrown.
        DebugControls.EndContext(context.Id);
        m_contexts.End(context.Id, out var last);
        if (last)
        {
          DebugControls.Detach();
          EndTrace();
          EndContextStreams(context);
        }
        throw;
      }
    }



    /// <inheritdoc/>
    public bool TryDebug(DebugContext context)
    {
      // Swallows every exception and reports only success or failure.
      try
      {
        Debug(context);
        return true;
      }
      catch { }
      return false;
    }
    
    /// <inheritdoc/>
    public bool TryDebug(DebugContext context, out ExecuteException exception)
    {
      exception = null;
      try
      {
        Debug(context);
        return true;
      }
      catch (ExecuteException ex)
      {
        exception = ex;
      }
      catch (Exception ex)
      {
        // Same conversion as TryRun: an ExecuteException is returned as is, anything else is
        // wrapped with its message.
        exception = new ExecuteException(ex.Message, ex);
      }
      return false;
    }
    
    /// <inheritdoc/>
    public bool TryDebug(DebugContext context, out Diagnosis diagnosis)
    {
      diagnosis = null;
      try
      {
        Debug(context);
        return true;
      }
      catch (ExecuteException ex)
      {
        // Execution errors carry the URI and position into an RCODE_EXEC04 diagnostic; other
        // errors carry the message only.
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC04", DiagnosticSeverity.Error, ex.Message,
          new CodeReference(Uri, ex.Position)));
      }
      catch (Exception ex)
      {
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC04", DiagnosticSeverity.Error, ex.Message));
      }
      return false;
    }

    /// <inheritdoc />
    public RunResult TryDebugGetResult(DebugContext context)
    {
      // Only ExecuteException becomes an errored Debug result; other exceptions propagate.
      try
      {
        Debug(context);
        return RunResult.OK(context.Id, BuildKind.Debug);
      }
      catch (ExecuteException ex)
      {
        return RunResult.Errored(context.Id, BuildKind.Debug, ex);
      }
    }

    /// <inheritdoc />
    public TimedRunResult TryDebugGetTimedResult(DebugContext context)
    {
      var sw = new Stopwatch();
      sw.Start();
      var result = TryDebugGetResult(context);
      var time = sw.Elapsed;
      sw.Stop();
      return new TimedRunResult(result, time);
    }

    public void Debug(DebugContext context)
    {
      // Unlike Run, no inspectors are consulted for debug executions.
      lock (m_trackerLock)
        BeginDebug(context);

      PlatformDocumentState docState = null;
      try
      {
        docState = PreExec(context);
        Execute(context);
        PostExec(context);
      }
      catch (Exception ex) when (DebugStopException.TryFindIn(ex, out var debugStop))
      {
        throw debugStop;
      }
      catch (Exception ex)
      {
        // Before conversion, the current frame of the first errored thread is recorded as a return
        // carrying its exception, so the trace shows that frame unwinding.
        TraceUncaughtException(context);
        var exception = Throw(context, ex);
        WriteException(context, exception);
        throw exception;
      }
      finally
      {
        lock (m_trackerLock)
          EndDebug(context);
        PostExecFinally(context, docState);
      }
    }

    /// <inheritdoc />
    public async Task<RunResult> TryDebugGetResultAsync(DebugContext context)
    {
      try
      {
        await DebugAsync(context);
        return RunResult.OK(context.Id, BuildKind.Debug);
      }
      catch (ExecuteException ex)
      {
        return RunResult.Errored(context.Id, BuildKind.Debug, ex);
      }
    }

    /// <inheritdoc />
    public async Task<TimedRunResult> TryDebugGetTimedResultAsync(DebugContext context)
    {
      var sw = new Stopwatch();
      sw.Start();
      var result = await TryDebugGetResultAsync(context);
      var time = sw.Elapsed;
      sw.Stop();
      return new TimedRunResult(result, time);
    }

    /// <summary>
    /// Same sequence as Debug, with the awaited execution running outside m_trackerLock.
    /// </summary>
    public async Task DebugAsync(DebugContext context)
    {
      lock (m_trackerLock)
        BeginDebug(context);

      PlatformDocumentState docState = null;
      try
      {
        docState = PreExec(context);
        await ExecuteAsync(context);
        PostExec(context);
      }
      catch (Exception ex) when (DebugStopException.TryFindIn(ex, out var debugStop))
      {
        throw debugStop;
      }
      catch (Exception ex)
      {
        TraceUncaughtException(context);
        var exception = Throw(context, ex);
        WriteException(context, exception);
        throw exception;
      }
      finally
      {
        lock (m_trackerLock)
          EndDebug(context);
        PostExecFinally(context, docState);
      }
    }


    internal void EndDebug(DebugContext context)
    {
      if (DebugControls is null)
        throw new NoDebugControlsException();
      // Each context is ended in the controls before the tracker. On the last context, the tracer
      // stays attached while a Debug group still holds the lock; the group's own teardown,
      // EndDebug(), detaches it. Streams close either way.
      DebugControls.EndContext(context.Id);
      m_contexts.End(context.Id, out var last);
      if (last)
      {
        if (false == m_contexts.IsLockedFor(BuildKind.Debug))
        {
          if (TracerState.Attached == DebugControls.TracerState)
            DebugControls.Detach();
          EndTrace();
        }
        EndContextStreams(context);
      }
    }

    /// <summary>
    /// Releases the Debug group lock, then detaches the controls if they are attached and ends
    /// tracing.
    /// </summary>
    internal void EndDebug()
    {
      if (DebugControls is null)
        throw new NoDebugControlsException();
      m_contexts.EndGroup(BuildKind.Debug);

      if (TracerState.Attached == DebugControls.TracerState)
        DebugControls.Detach();
      EndTrace();
    }


    /// <summary>
    /// Traces the frame of the first errored thread of the given context
    /// as a return with its exception.
    /// </summary>
    /// <param name="context"></param>
    private void TraceUncaughtException(DebugContext context)
    {
      var thread = DebugControls.Results.GetErroredThreads(context.Id).FirstOrDefault();
      if (thread is not null)
      {
        var frame = thread.CurrentFrame;
        DebugControls.Trace
        (
          ExecFrame.OnReturn
          (
            frame.ContextId, 
            frame.ThreadId, 
            frame.FrameId,
            frame.Reference, 
            frame.Exception 
          )
        );
      }
    }
    /// <summary>
    /// Raised by the DebugControls setter with the previous controls.
    /// </summary>
    protected virtual void OnDebugControlsChanged(DebugControlsSetEventArgs args)
      => DebugControlsSet?.Invoke(this, args);

    public class DebugControlsSetEventArgs : PropertySetEventArgs<IDebugControls>
    {
      public DebugControlsSetEventArgs(IDebugControls prev) : base(prev)
      { }
    }

    #endregion

    #region Profile

    protected IProfiler m_profiler;

    public event CodeEventHandler<ProfilerSetEventArgs> ProfilerSet;
    /// <inheritdoc />
    public IProfiler Profiler
    {
      get => m_profiler;
      // Same guards and event rules as DebugControls: no change while a Profile group holds the
      // lock or while the current profiler is attached.
      set
      {
        if (m_contexts.IsLockedFor(BuildKind.Profile))
          throw new ExecuteException("Can not change profiler while code is being profiled");
          
        var profilerState = m_profiler?.TracerState;
        if (TracerState.Attached == profilerState)
          throw new ExecuteException("Can not change profiler while existing profiler is already connected");

        var prevProfiler = m_profiler;
        m_profiler = value;
        HasProfiler = m_profiler is not null;
        if (prevProfiler is null && value is not null
          || prevProfiler is not null && prevProfiler != value)
          OnProfilerChanged(new ProfilerSetEventArgs(prevProfiler));
      }
    }

    /// <inheritdoc />
    public bool HasProfiler { get; private set; }

    /// <inheritdoc />
    public virtual bool CanProfile => Language.Capabilities.CanTrace && CanRun && HasProfiler;

    readonly IsAsyncSpecifierByText m_asyncSpecifier = new IsAsyncSpecifierByText();

    /// <summary>
    /// Whether the text flags the code async (an "// async: true" or "# async: true" line among
    /// its first lines); not specified when it has no such line.
    /// </summary>
    public IsAsyncResult CheckAsync() => m_asyncSpecifier.Specify(this);

    /// <summary>
    /// Mirrors BeginDebug(ContextIdentity) for the profiler. The Profile group lock is taken only
    /// when the profiler starts out detached.
    /// </summary>
    internal void BeginProfile(ContextIdentity groupId)
    {
      if (string.IsNullOrEmpty(groupId.Name))
        throw new BadRunGroupNameException();
        
      if (Profiler is null)
        throw new NoProfilerException();
      
      m_contexts.ThrowIfNotLockedFor(BuildKind.Profile);
      if (TracerState.Detached == Profiler.TracerState)
      {
        BeginTrace(Profiler);
        Profiler.Attach(Id);
        Profiler.BeginContextGroup(groupId);
        m_contexts.BeginGroupLock(BuildKind.Profile, groupId);
      }
    }

    /// <summary>
    /// Mirrors BeginDebug(DebugContext): the kind must be Profile, the first context restores
    /// packages, opens streams and attaches the profiler, and a failure unwinds in reverse order.
    /// </summary>
    internal void BeginProfile(ProfileContext context)
    {
      if (Profiler is null)
        throw new NoProfilerException();
        
      if (context.BuildKind != BuildKind.Profile)
        throw new InvalidBuildKindException(BuildKind.Profile, context.BuildKind);
  
      m_contexts.ThrowIfNotLockedFor(BuildKind.Profile);
      m_contexts.Begin(context, out var first);
      try
      {
        if (first)
        {
          SaveAndRestorePackages(context, this);
          BeginContextStreams(context);
          
          if (TracerState.Detached == Profiler.TracerState)
          {
            BeginTrace(Profiler);
            Profiler.Attach(Id);
          }
        }
        Profiler.BeginContext(context.Id);
      }
      catch
      {
        Profiler.EndContext(context.Id);
        m_contexts.End(context.Id, out var last);
        if (last)
        {
          Profiler.Detach();
          EndTrace();
          EndContextStreams(context);
        }
        throw;
      }
    }

    /// <inheritdoc/>
    public bool TryProfile(ProfileContext context)
    {
      // Swallows every exception and reports only success or failure.
      try
      {
        Profile(context);
        return true;
      }
      catch { }
      return false;
    }
    
    /// <inheritdoc/>
    public bool TryProfile(ProfileContext context, out ExecuteException exception)
    {
      exception = null;
      try
      {
        Profile(context);
        return true;
      }
      catch (ExecuteException ex)
      {
        exception = ex;
      }
      catch (Exception ex)
      {
        exception = new ExecuteException(ex.Message, ex);
      }
      return false;
    }
    
    /// <inheritdoc/>
    public bool TryProfile(ProfileContext context, out Diagnosis diagnosis)
    {
      diagnosis = null;
      try
      {
        Profile(context);
        return true;
      }
      catch (ExecuteException ex)
      {
        // Same diagnostic mapping as TryRun and TryDebug, using RCODE_EXEC04.
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC04", DiagnosticSeverity.Error, ex.Message,
          new CodeReference(Uri, ex.Position)));
      }
      catch (Exception ex)
      {
        diagnosis = new Diagnosis(new Diagnostic("RCODE_EXEC04", DiagnosticSeverity.Error, ex.Message));
      }
      return false;
    }

    /// <inheritdoc />
    public RunResult TryProfileGetResult(ProfileContext context)
    {
      // Only ExecuteException becomes an errored Profile result; others propagate.
      try
      {
        Profile(context);
        return RunResult.OK(context.Id, BuildKind.Profile);
      }
      catch (ExecuteException ex)
      {
        return RunResult.Errored(context.Id, BuildKind.Profile, ex);
      }
    }

    /// <inheritdoc />
    public TimedRunResult TryProfileGetTimedResult(ProfileContext context)
    {
      var sw = new Stopwatch();
      sw.Start();
      var result = TryProfileGetResult(context);
      var time = sw.Elapsed;
      sw.Stop();
      return new TimedRunResult(result, time);
    }

    /// <summary>
    /// Unlike Debug, there is no debug-stop filter and no uncaught-exception frame is traced; every
    /// failure is converted, written and rethrown.
    /// </summary>
    public void Profile(ProfileContext context)
    {
      lock (m_trackerLock)
        BeginProfile(context);

      PlatformDocumentState docState = null;
      try
      {
        docState = PreExec(context);
        Execute(context);
        PostExec(context);
      }
      catch (Exception ex)
      {
        var exception = Throw(context, ex);
        WriteException(context, exception);
        throw exception;
      }
      finally
      {
        lock (m_trackerLock)
          EndProfile(context);
        PostExecFinally(context, docState);
      }
    }

    /// <inheritdoc />
    public async Task<RunResult> TryProfileGetResultAsync(ProfileContext context)
    {
      try
      {
        await ProfileAsync(context);
        return RunResult.OK(context.Id, BuildKind.Profile);
      }
      catch (ExecuteException ex)
      {
        return RunResult.Errored(context.Id, BuildKind.Profile, ex);
      }
    }

    /// <inheritdoc />
    public async Task<TimedRunResult> TryProfileGetTimedResultAsync(ProfileContext context)
    {
      var sw = new Stopwatch();
      sw.Start();
      var result = await TryProfileGetResultAsync(context);
      var time = sw.Elapsed;
      sw.Stop();
      return new TimedRunResult(result, time);
    }

    /// <summary>
    /// Same sequence as Profile, with the awaited execution running outside m_trackerLock.
    /// </summary>
    public async Task ProfileAsync(ProfileContext context)
    {
      lock (m_trackerLock)
        BeginProfile(context);

      PlatformDocumentState docState = null;
      try
      {
        docState = PreExec(context);
        await ExecuteAsync(context);
        PostExec(context);
      }
      catch (Exception ex)
      {
        var exception = Throw(context, ex);
        WriteException(context, exception);
        throw exception;
      }
      finally
      {
        lock (m_trackerLock)
          EndProfile(context);
        PostExecFinally(context, docState);
      }
    }
    
    /// <summary>
    /// On the last context the profiler stays attached while a Profile group holds the lock;
    /// EndProfile() detaches it when the group ends.
    /// </summary>
    internal void EndProfile(ProfileContext context)
    {
      if (Profiler is null)
        throw new NoProfilerException();
      Profiler.EndContext(context.Id);
      m_contexts.End(context.Id, out var last);
      if (last)
      {
        if (false == m_contexts.IsLockedFor(BuildKind.Profile))
        {
          if (TracerState.Attached == Profiler.TracerState)
            Profiler.Detach();
          EndTrace();
        }
        EndContextStreams(context);
      }
    }

    /// <summary>
    /// Releases the Profile group lock, then detaches the profiler if attached and ends tracing.
    /// </summary>
    internal void EndProfile()
    {
      if (Profiler is null)
        throw new NoProfilerException();
      m_contexts.EndGroup(BuildKind.Profile);

      if (TracerState.Attached == Profiler.TracerState)
        Profiler.Detach();
      EndTrace();
    }
    
    protected virtual void OnProfilerChanged(ProfilerSetEventArgs args)
      => ProfilerSet?.Invoke(this, args);

    public class ProfilerSetEventArgs : PropertySetEventArgs<IProfiler>
    {
      public ProfilerSetEventArgs(IProfiler prev) : base(prev)
      { }
    }
    
    #endregion

    #region Exit code, cache & exceptions

    /// <summary>
    /// Set when an ExitException is parsed and cleared by SaveAndRestorePackages on the first
    /// context of every build, run, debug or profile, so it reflects only the latest execution.
    /// </summary>
    protected int? m_lastExitCode;

    /// <summary>
    /// Reports false and leaves exitCode at 0 when the last execution ended without an
    /// ExitException.
    /// </summary>
    public bool TryGetLastExitCode(out int exitCode)
    {
      exitCode = 0;
      if (m_lastExitCode.HasValue)
      {
        exitCode = m_lastExitCode.Value;
        return true;
      }
      return false;
    }

    /// <summary>
    /// Returns true when there was nothing to expire. False means IsCached or ExpireCache threw.
    /// </summary>
    public bool TryExpireCache()
    {
      try
      {
        if (IsCached())
          ExpireCache();
        return true;
      }
      catch { }
      return false;
    }

    public bool TryExpireCache(BuildContext context)
    {
      try
      {
        if (IsCached(context))
          ExpireCache();
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// A null exception is refused by throwing instead of returning. A TargetInvocationException is
    /// unwrapped one level to the script's own error. The fallbacks after ParseException only
    /// matter for overrides that return null, because the default never does. A failure while
    /// parsing still yields an ExecuteException that wraps the parsing error.
    /// </summary>
    public ExecuteException Throw(RunContext context, Exception exception)
    {
      if (exception is null)
        throw new ExecuteException("Exception to throw is null");

      var error = exception is System.Reflection.TargetInvocationException && exception.InnerException is not null
        ? exception.InnerException
        : exception;

      try
      {
        return ParseException(context, error)
            ?? error as ExecuteException
            ?? new ExecuteException(error.Message, error);
      }
      catch (Exception ex)
      {
        return new ExecuteException("Error occured during parsing exception", ex);
      }
    }

    public virtual ReadOnlyContextOptions GetContextOptionsDefaults() => ReadOnlyContextOptions.Empty;

    protected virtual SourceBinary CompileSource(BuildContext context) => throw new NotSupportedException();

    /// <summary>
    /// By default an exception that is not recognized, an ExecuteException included, is wrapped in
    /// a new ExecuteException carrying its message.
    /// </summary>
    protected virtual ExecuteException ParseException(RunContext context, Exception exception)
    {
      return TryParseKnownException(context, exception, out var executeException)
        ? executeException
        : new ExecuteException(exception.Message, exception);
    }

    protected bool TryParseKnownException(RunContext context, Exception exception, out ExecuteException executeException)
    {
      executeException = null;
      // A debug stop is recognized only in a Debug context; in other kinds it falls through as an
      // ordinary exception.
      if (exception is DebugStopException debugStop)
      {
        if (BuildKind.Debug != context.BuildKind)
          return false;

        executeException = debugStop;
        return true;
      }

      // An exit is treated as a known result, and its exit code is kept for TryGetLastExitCode.
      if (exception is ExitException exit)
      {
        executeException = exit;
        m_lastExitCode = exit.ExitCode;
        return true;
      }

      return false;
    }

    #endregion

    #region Groups

    /// <summary>
    /// The group currently driving this code. ThisCode falls back to the group's context when the
    /// calling thread has none of its own.
    /// </summary>
    protected bool m_inRunGroup;
    protected RunGroup m_runGroup;

    public RunGroup RunWith(string name) => RunWith(new ContextIdentity(name));

    /// <summary>
    /// The group is recorded before BeginRun takes the lock, and the group object is returned to
    /// the caller.
    /// </summary>
    public RunGroup RunWith(ContextIdentity contextId)
    {
      var group = new RunGroup(this);
      BeginRunGroup(group);
      BeginRun(contextId);
      return group;
    }

    /// <summary>
    /// Besides locking the group, this begins the given context right away through
    /// BeginRun(RunContext).
    /// </summary>
    public RunGroup RunWith(RunContext context)
    {
      var group = new RunGroup(this, context);
      BeginRunGroup(group);
      BeginRun(context);
      return group;
    }

    public TRunGroup RunWith<TRunGroup>(TRunGroup group, string name) where TRunGroup : RunGroup
      => RunWith(group, new ContextIdentity(name));

    public TRunGroup RunWith<TRunGroup>(TRunGroup group, ContextIdentity contextId) where TRunGroup : RunGroup
    {
      BeginRunGroup(group);
      BeginRun(contextId);
      return group;
    }

    public TRunGroup RunWith<TRunGroup>(TRunGroup group, RunContext context) where TRunGroup : RunGroup
    {
      BeginRunGroup(group);
      BeginRun(context);
      return group;
    }

    public DebugGroup DebugWith(string name) => DebugWith(new ContextIdentity(name));

    /// <summary>
    /// Same pattern for debugging: record the group, then attach and lock through BeginDebug.
    /// </summary>
    public DebugGroup DebugWith(ContextIdentity contextId)
    {
      var group = new DebugGroup(this);
      BeginRunGroup(group);
      BeginDebug(contextId);
      return group;
    }

    public DebugGroup DebugWith(DebugContext context)
    {
      var group = new DebugGroup(this, context);
      BeginRunGroup(group);
      BeginDebug(context);
      return group;
    }

    public TDebugGroup DebugWith<TDebugGroup>(TDebugGroup group, string name) where TDebugGroup : DebugGroup
      => DebugWith(group, new ContextIdentity(name));

    public TDebugGroup DebugWith<TDebugGroup>(TDebugGroup group, ContextIdentity contextId) where TDebugGroup : DebugGroup
    {
      BeginRunGroup(group);
      BeginDebug(contextId);
      return group;
    }

    public TDebugGroup DebugWith<TDebugGroup>(TDebugGroup group, DebugContext context) where TDebugGroup : DebugGroup
    {
      BeginRunGroup(group);
      BeginDebug(context);
      return group;
    }

    public ProfileGroup ProfileWith(string name) => ProfileWith(new ContextIdentity(name));

    /// <summary>
    /// Same pattern for profiling: record the group, then attach and lock through BeginProfile.
    /// </summary>
    public ProfileGroup ProfileWith(ContextIdentity contextId)
    {
      var group = new ProfileGroup(this);
      BeginRunGroup(group);
      BeginProfile(contextId);
      return group;
    }

    public ProfileGroup ProfileWith(ProfileContext context)
    {
      var group = new ProfileGroup(this, context);
      BeginRunGroup(group);
      BeginProfile(context);
      return group;
    }

    public TProfileGroup ProfileWith<TProfileGroup>(TProfileGroup group, string name) where TProfileGroup : ProfileGroup
      => ProfileWith(group, new ContextIdentity(name));

    public TProfileGroup ProfileWith<TProfileGroup>(TProfileGroup group, ContextIdentity contextId) where TProfileGroup : ProfileGroup
    {
      BeginRunGroup(group);
      BeginProfile(contextId);
      return group;
    }

    public TProfileGroup ProfileWith<TProfileGroup>(TProfileGroup group, ProfileContext context) where TProfileGroup : ProfileGroup
    {
      BeginRunGroup(group);
      BeginProfile(context);
      return group;
    }

    /// <summary>
    /// Only one group is remembered; a new one replaces the previous. EndRunGroup clears the state
    /// whatever group it is given.
    /// </summary>
    protected internal virtual void BeginRunGroup(RunGroup runGroup)
    {
      m_runGroup = runGroup;
      m_inRunGroup = true;
    }

    protected internal virtual void EndRunGroup(RunGroup runGroup)
    {
      m_inRunGroup = false;
      m_runGroup = null;
    }

    #endregion

    #region Permissions

    /// <summary>
    /// Both flags default to allowed. Each can be assigned once, and a second assignment throws
    /// even when it repeats the same value.
    /// </summary>
    public CodePermissions Permissions { get; } = new CodePermissions();

    public class CodePermissions
    {
      private bool? _allowStage;
      private bool? _allowStore;

      public bool AllowStage
      {
        get => _allowStage ?? true;
        set
        {
          if (_allowStage.HasValue)
            throw new NotPermittedException("Permissions can only be set once");
          _allowStage = value;
        }
      }

      public bool AllowStore
      {
        get => _allowStore ?? true;
        set
        {
          if (_allowStore.HasValue)
            throw new NotPermittedException("Permissions can only be set once");
          _allowStore = value;
        }
      }
    }

    #endregion

    #region Load, Store & Revert

    /// <summary>
    /// Reloads from the current storage without re-adopting it, so StorageSet does not fire.
    /// Load(IStorage) also adopts the storage it reads.
    /// </summary>
    public void Load()
    {
      if (Storage is null) throw new StorageMissingException(this);
      Load(Storage, m_storageSerializer, false);
    }
    public void Load(IStorage storage)
    {
      Load(storage, m_storageSerializer);
    }
    public void Load(IStorage storage, ICodeStorageSerializer serializer)
    {
      Load(storage, serializer, true);
    }
    public void Load(StorageState storageState)
    {
      Load(storageState, m_storageSerializer);
    }
    /// <summary>
    /// Reads a state that was already loaded into this code; the code's storage is not changed.
    /// </summary>
    public void Load(StorageState storageState, ICodeStorageSerializer serializer)
    {
      if (storageState is null)       throw new ArgumentNullException(nameof(storageState));
      if (serializer is null)         throw new ArgumentNullException(nameof(serializer));
      if (!Permissions.AllowStore)
        throw new NotPermittedException("Loading or storing from and to storage is not permitted");

      serializer.Read(this, storageState);
    }

    /// <summary>
    /// False when there is no storage or permission is denied. Null arguments still throw rather
    /// than returning false.
    /// </summary>
    public bool TryLoad()
    {
      return Storage is not null && TryLoad(Storage, m_storageSerializer, false);
    }
    public bool TryLoad(IStorage storage)
    {
      return TryLoad(storage, m_storageSerializer);
    }
    public bool TryLoad(IStorage storage, ICodeStorageSerializer serializer)
    {
      return TryLoad(storage, serializer, true);
    }
    public bool TryLoad(StorageState storageState)
    {
      return TryLoad(storageState, m_storageSerializer);
    }
    public bool TryLoad(StorageState storageState, ICodeStorageSerializer serializer)
    {
      if (storageState is null)       throw new ArgumentNullException(nameof(storageState));
      if (serializer is null)         throw new ArgumentNullException(nameof(serializer));
      if (!Permissions.AllowStore) return false;

      try
      {
        serializer.Read(this, storageState);
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Reads the storage's LastState back into the code. Read-only storage is rejected.
    /// </summary>
    public void Revert()
    {
      if (Storage is null) throw new StorageMissingException(this);
      if (Storage.IsReadOnly) throw new ReadOnlyStorageException();
      Revert(Storage.LastState);
    }
    public void Revert(StorageState storageState)
    {
      Revert(storageState, m_storageSerializer);
    }
    public void Revert(StorageState storageState, ICodeStorageSerializer serializer)
    {
      if (storageState is null)         throw new ArgumentNullException(nameof(storageState));
      if (serializer is null)           throw new ArgumentNullException(nameof(serializer));
      if (!Permissions.AllowStore) throw new NotPermittedException("Loading or storing from and to storage is not permitted");
      if (Storage is null) throw new StorageMissingException(this);

      serializer.Read(this, storageState);
    }

    public bool TryRevert()
    {
      // A missing storage returns false, but read-only storage still throws.
      if (Storage is null) return false;
      if (Storage.IsReadOnly) throw new ReadOnlyStorageException();
      return TryRevert(Storage.LastState);
    }
    public bool TryRevert(StorageState storageState)
    {
      return TryRevert(storageState, m_storageSerializer);
    }
    public bool TryRevert(StorageState storageState, ICodeStorageSerializer serializer)
    {
      if (storageState is null)         throw new ArgumentNullException(nameof(storageState));
      if (serializer is null)           throw new ArgumentNullException(nameof(serializer));
      if (!Permissions.AllowStore) return false;

      try
      {
        Revert(storageState, serializer);
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Writes to the current storage without re-adopting it.
    /// </summary>
    public void Store()
    {
      if (Storage is null) throw new StorageMissingException(this);
      Store(Storage, m_storageSerializer, false);
    }
    public void Store(IStorage storage)
    {
      Store(storage, m_storageSerializer);
    }
    public void Store(IStorage storage, ICodeStorageSerializer serializer)
    {
      Store(storage, serializer, true);
    }
    public bool TryStore()
    {
      return Storage is not null && TryStore(Storage, m_storageSerializer, false);
    }
    public bool TryStore(IStorage storage)
    {
      return TryStore(storage, m_storageSerializer);
    }
    public bool TryStore(IStorage storage, ICodeStorageSerializer serializer)
    {
      return TryStore(storage, serializer, true);
    }

    public void StoreCopy(IStorage storage)
    {
      StoreCopy(storage, m_storageSerializer);
    }
    /// <summary>
    /// Serializes the code on top of the storage's LastState with the Store context and writes it.
    /// The storage is not adopted, so this code's own Storage is unchanged.
    /// </summary>
    public void StoreCopy(IStorage storage, ICodeStorageSerializer serializer)
    {
      if (storage is null)          throw new ArgumentNullException(nameof(storage));
      if (!Permissions.AllowStore)
        throw new NotPermittedException("Loading or storing from and to storage is not permitted");
      if (storage.IsReadOnly) throw new ReadOnlyStorageException();
      storage.Store(serializer.Write(this, storage.LastState, StorableSerializerContext.Store));
    }
    public bool TryStoreCopy(IStorage storage)
    {
      return TryStoreCopy(storage, m_storageSerializer);
    }
    /// <summary>
    /// Permission denial and read-only storage return false before anything is attempted; other
    /// failures are swallowed.
    /// </summary>
    public bool TryStoreCopy(IStorage storage, ICodeStorageSerializer serializer)
    {
      if (storage is null)          throw new ArgumentNullException(nameof(storage));
      if (!Permissions.AllowStore) return false;
      if (storage.IsReadOnly) return false;
      try
      {
        StoreCopy(storage, serializer);
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Detaches the storage; the setter raises StorageSet, which may carry the storage title over
    /// as an explicit title.
    /// </summary>
    public void Unstore()
    {
      if (Storage is null)
        return;
      Storage = null;
    }
    public bool TryUnstore()
    {
      try
      {
        Unstore();
        return true;
      }
      catch { }
      return false;
    }

    protected void Load(IStorage storage, ICodeStorageSerializer serializer, bool setStorage)
    {
      if (storage is null)          throw new ArgumentNullException(nameof(storage));
      if (serializer is null)       throw new ArgumentNullException(nameof(serializer));
      if (!Permissions.AllowStore)
        throw new NotPermittedException("Loading or storing from and to storage is not permitted");

      // The storage is adopted only after its state has been read successfully, so a failed read
      // leaves the previous storage in place.
      var storageState = storage.Load();
      serializer.Read(this, storageState);
      if (setStorage)
        Storage = storage;
    }
    protected bool TryLoad(IStorage storage, ICodeStorageSerializer serializer, bool setStorage)
    {
      if (storage is null)          throw new ArgumentNullException(nameof(storage));
      if (serializer is null)       throw new ArgumentNullException(nameof(serializer));
      if (!Permissions.AllowStore) return false;
      try
      {
        this.Load(storage, serializer, setStorage);
        return true;
      }
      catch { }
      return false;
    }
    protected void Store(IStorage storage, ICodeStorageSerializer serializer, bool setStorage)
    {
      // When the target already equals the current storage it is not reassigned, which avoids a
      // redundant StorageSet event and title reset.
      StoreCopy(storage, serializer);
      if (this.Storage?.Equals(storage) == true) return;
      if(setStorage)
        Storage = storage;

    }
    protected bool TryStore(IStorage storage, ICodeStorageSerializer serializer, bool setStorage)
    {
      if (storage is null)          throw new ArgumentNullException(nameof(storage));
      if (!Permissions.AllowStore) return false;
      if (storage.IsReadOnly) return false;
      try
      {
        Store(storage, serializer, setStorage);
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Uri falls back to the stage storage, so this yields a path even for an unstored code.
    /// </summary>
    protected string GetStoragePath() => Uri.ToNormPath();
    protected string GetAbsoluteStoragePath()
    {
      var uri = Uri;
      // File URIs become full local paths; any other URI is returned in absolute form.
      return uri.IsFile
        ? Path.GetFullPath(uri.ToNormPath())
        : uri.AbsoluteUri;
    }
    protected string GetStorageDirectory() => Path.GetDirectoryName(GetStoragePath());

    protected IPathResolver CreatePathResolverWithStorage(BuildOptions options)
    {
      // With PreferBasePathResolution, the storage directory is searched first and the options'
      // resolver is the fallback; otherwise the options' resolver is used alone.
      return options.PreferBasePathResolution
        ? CreatePathResolverWithStorage(options.PathResolver)
        : options.PathResolver;
    }
    protected IPathResolver CreatePathResolverWithStorage(IPathResolver resolver)
      => CreatePathResolverWithStorage().Else(resolver);
    protected IPathResolver CreatePathResolverWithStorage()
      => new SearchPathResolver(GetStorageDirectory());

    #endregion

    #region RestorePackages

    /// <summary>
    /// The context itself serves as the build options for the restore. Saving happens only when
    /// requested and the storage is writable. With a progress reporter, completion is reported
    /// after the restore returns.
    /// </summary>
    private static void SaveAndRestorePackages(BuildContext context, Code code)
    {
      code.m_lastExitCode = null;
      if (context.SaveCode && code.HasStorage && !code.Storage.IsReadOnly)
        code.Store();
      if (context.RestorePackages)
      {
        if (context.HasProgressReporter)
        {
          code.RestorePackages(context, context.ProgressReporter);
          context.ProgressReporter.Report(ProgressReport.Complete);
        }
        else code.RestorePackages(context);
      }
    }

    #endregion


    #region Storage

    public event CodeEventHandler<CodeStorageSetEventArgs> StorageSet;
    /// <summary>
    /// Falls back to the stage storage's URI when the code is not stored.
    /// </summary>
    public Uri Uri => (Storage?.Uri ?? StageStorage!.Uri);
    public bool HasStorage => Storage is not null;
    public StorageStatus StoredStatus
    {
      get
      {
        if(Storage is null)
          return StorageStatus.NotStored;
        if (Storage.IsDeleted)
          return StorageStatus.Deleted;
        if(Storage.IsExpired)
          return StorageStatus.Expired;
        // The live code is serialized against the stored state in signature-check mode; a matching
        // signature means the stored copy is current. For example, an edit after the last Store
        // changes the text signature and yields Expired. A failed load counts as NotStored.
        if(Storage.TryLoad(out var state))
        {
          var signature = m_storageSerializer.Write
            (
            this, state, StorableSerializerContext.StorageSignatureCheck
            ).Signature;
          return signature == state.Data.Signature
            ? StorageStatus.Current
            : StorageStatus.Expired;
        }
        return StorageStatus.NotStored;
      }
    }

    public IStorage Storage
    {
      get => m_storage;
      // Raises StorageSet on every assignment, including the same instance; Store compares before
      // assigning to avoid this.
      protected set
      {
        var prevStorage = m_storage;
        m_storage = value;

        OnStorageSet(new CodeStorageSetEventArgs(prevStorage));
      }
    }
    protected IStorage m_storage;

    public bool StorageTitlePrevails
    {
      get => m_storageTitlePrevails;
      set
      {
        if (m_storageTitlePrevails != value)
        {
          m_storageTitlePrevails = value;
          OnStorageTitlePrevailsChanged();
        }
      }
    }
    protected bool m_storageTitlePrevails = true;
    public class CodeStorageSetEventArgs : StorageSetEventArgs
    {
      public CodeStorageSetEventArgs(IStorage prev) : base(prev) { }
    }
    protected virtual void OnStorageSet(CodeStorageSetEventArgs args)
    {
      // When storage is removed and no explicit title is set, the old storage title becomes the
      // explicit title so the name survives.
      if (m_storage is null)
      {
        var prevStorage = args.Previous;
        if (prevStorage is not null && GetTitleSource() != CodeTitleSource.CodeTitle)
          Title = prevStorage.Title;
      }
      else if (m_storageTitlePrevails)
      {
        m_setTitle = string.Empty;
        GetTitleSource(args.Previous, out var prevTitle);
        OnTitleSet(new TitleSetEventArgs(prevTitle));
      }

      // Breakpoints were keyed by the old URI, which is the previous storage's URI or the stage
      // URI, so they are moved to this code's new URI.
      var prevUri = args.Previous?.Uri ?? StageStorage.Uri;
      DebugControls?.Breakpoints.UpdateReferences(prevUri, this);
      StorageSet?.Invoke(this, args);
    }

    protected virtual void OnStorageTitlePrevailsChanged() { }
    public ICodeStorageSerializer Serializer => m_storageSerializer;
    protected ICodeStorageSerializer m_storageSerializer = new CodeTextSerializer();

    #endregion

    #region Stage
    /// <summary>
    /// Starts as a fresh stage storage; UnStage(StageStorage) replaces it.
    /// </summary>
    public StageStorage StageStorage { get; private set; } = new StageStorage();

    public StageStatus StoredStageStatus
    {
      get
      {
        var lastState = StageStorage.Load();
        // Same signature check as StoredStatus, against the stage storage's last stored state.
        var signature = m_storageSerializer.Write(this, lastState, StorableSerializerContext.StageSignatureCheck).Signature;
        return signature == lastState.Data.Signature ? StageStatus.Current : StageStatus.Expired;
      }
    }

    public void Stage()
    {
      if (false == Permissions.AllowStage)
        throw new NotPermittedException("Staging is not permitted");
      // The code is serialized on top of the stage storage's last state with the Stage context
      // before being stored there.
      var state = m_storageSerializer.Write(this, StageStorage.LastState, StorableSerializerContext.Stage);
      StageStorage.Store(state);
      OnStaged();
    }

    public void UnStage(StageStorage stageStorage)
    {
      // A null argument is ignored; otherwise the given stage storage replaces the current one and
      // is read into the code.
      if (stageStorage is not null)
      {
        StageStorage = stageStorage;
        UnStage();
      }
    }

    /// <summary>
    /// Uri to the stage storage file. If it does not exist, is ignored. 
    /// </summary>
    /// <param name="stageStorageUri"></param>
    public void UnStage(Uri stageStorageUri)
    {
      if(File.Exists(stageStorageUri.ToNormPath()))
        UnStage(new StageStorage(stageStorageUri));
    }
    public void UnStage()
    {
      if (false == Permissions.AllowStage)
        throw new NotPermittedException("Staging is not permitted");
      // Reads the stage storage's loaded state into this code and then calls the OnUnStaged hook.
      m_storageSerializer.Read(this, StageStorage.Load());
      OnUnStaged();
    }

    protected virtual void OnStaged() { }
    protected virtual void OnUnStaged() { }
    #endregion

    #region Support

    public bool TryDiagnose(DiagnoseOptions options, out IEnumerable<Diagnostic> diagnostics)
    {
      diagnostics = null;
      if (Language.Support.Capabilities.CanDiagnose)
      {
        // Diagnosis runs between BeginSupport and EndSupport. The method returns false without
        // calling the language when it cannot diagnose.
        Language.Support.BeginSupport(this);
        diagnostics = Language.Support.Diagnose(SupportRequest.Empty, this, options);
        Language.Support.EndSupport(this);
        return true;
      }
      return false;
    }

    public bool TryFormat(FormatOptions options, out string formatted)
    {
      formatted = null;
      if (Language.Support.Capabilities.CanFormat)
      {
        // Same bracket for formatting; formatted stays null when the language cannot format.
        Language.Support.BeginSupport(this);
        formatted = Language.Support.Format(SupportRequest.Empty, this, options);
        Language.Support.EndSupport(this);
        return true;
      }
      return false;
    }

    /// <summary>
    /// Turns a missing capability into LanguageFeatureNotSupportedException naming the language.
    /// </summary>
    public IEnumerable<Diagnostic> Diagnose(DiagnoseOptions options)
    {
      if (TryDiagnose(options, out var diagnostics))
        return diagnostics;
      throw new LanguageFeatureNotSupportedException($"{Language.Id} does not support diagnosing code");
    }

    public string Format(FormatOptions options)
    {
      if (TryFormat(options, out var formatted))
        return formatted;
      throw new LanguageFeatureNotSupportedException($"{Language.Id} does not support formatting code");
    }

    #endregion

    #region Testing

    public virtual bool HasTestCases => false;
    public virtual IEnumerable<TestCase> GetTestCases() => Enumerable.Empty<TestCase>();

    #endregion

    #region Title
    /// <summary>
    /// The code default title. e.g. "Untitled"
    /// </summary>
    public static string DefaultTitle { get; } = "Untitled";

    /// <summary>
    /// The explicitly set title. Empty means the title comes from storage or DefaultTitle.
    /// </summary>
    protected string m_setTitle = string.Empty;

    public event CodeEventHandler<TitleSetEventArgs> TitleSet;
    /// <summary>
    /// The effective title is the explicit title, else the storage title, else DefaultTitle.
    /// </summary>
    public string Title
    {
      get
      {
        // ReSharper disable once UnusedVariable
        GetTitleSource(Storage, out var title);
        return title;
      }
      set
      {
        // The new value is compared with the explicit title, not the effective one, while the
        // event carries the effective old title. With no storage and no explicit title, assigning
        // "" does nothing, but assigning "Untitled" stores it explicitly and fires with "Untitled"
        // as the old value.
        var oldVal = Title;
        var newVal = value ?? string.Empty;
        if (!newVal.Equals(m_setTitle))
        {
          m_setTitle = newVal;
          OnTitleSet(new TitleSetEventArgs(oldVal));
        }
      }
    }

    public CodeTitleSource GetTitleSource()
    {
      // Same decision as the overload below, but against the current storage and without producing
      // the title.
      if (string.IsNullOrEmpty(m_setTitle))
        return HasStorage
          ? CodeTitleSource.StorageTitle
          : CodeTitleSource.DefaultTitle;
      return CodeTitleSource.CodeTitle;
    }
    /// <summary>
    /// Takes the storage as a parameter so OnStorageSet can work out what the title was under the
    /// previous storage.
    /// </summary>
    public CodeTitleSource GetTitleSource(IStorage storage, out string title)
    {
      if (string.IsNullOrEmpty(m_setTitle))
      {
        if (storage is null)
        {
          title = DefaultTitle;
          return CodeTitleSource.DefaultTitle;
        }
        title = storage.Title;
        return CodeTitleSource.StorageTitle;
      }
      title = m_setTitle;
      return CodeTitleSource.CodeTitle;
    }
    public enum CodeTitleSource { DefaultTitle, StorageTitle, CodeTitle, }
    protected virtual void OnTitleSet(TitleSetEventArgs args)
      => TitleSet?.Invoke(this, args);
    public class TitleSetEventArgs : PropertySetEventArgs<string>
    {
      public TitleSetEventArgs(string prev) : base(prev) { }
    }

    #endregion

    #region TextContainer

    public class TextChangedArgs : EventArgs
    {
      public bool Transformed { get; }
      public TextChangedArgs(TextChange change)
      {
        Transformed = change.Transformed;
      }
    }

    public class TextReadOnlySetEventArgs : PropertySetEventArgs<bool>
    {
      public TextReadOnlySetEventArgs(bool prev) : base(prev)
      { }
    }

    /// <summary>
    /// Extends the text container with a transformer stack, exec and package specifiers, extra
    /// specifiers and referenced sources. Exec specs are cached until the text changes, and text
    /// and read-only changes are reported to the owning code before this container's own events.
    /// </summary>
    public class TextContainer : Rhino.Runtime.Code.Text.TextContainer
    {
      protected readonly Code m_code;
      protected readonly ICodeExecSpecifier m_execSpecifier;
      protected readonly ICodePackageSpecifier m_packageSpecifier;

      protected ExecSpecifierResult m_currentExecSpecs;

      public event CodeEventHandler<TextReadOnlySetEventArgs> ReadOnlySet;
      public event CodeEventHandler<TextChangedArgs> Changed;
      

      public TextContainer(Code code, ICodeExecSpecifier execSpecifier, ICodePackageSpecifier packageSpecifier)
      {
        if (code is null)            throw new ArgumentNullException(nameof(code));
        if (execSpecifier is null)    throw new ArgumentNullException(nameof(execSpecifier));
        if (packageSpecifier is null) throw new ArgumentNullException(nameof(packageSpecifier));
        
        m_code              = code;
        m_execSpecifier     = execSpecifier;
        m_packageSpecifier  = packageSpecifier;
        Transformers        = new TransformerStack();
        Specifiers          = new SpecifierSet(code);
        References          = new TextReferenceSet(code);
      }

      public TextContainer(Code code) : this(code, new ExecSpecifierByText(), new PackageSpecifierByText()) {}
      public TextContainer(Code code, ICodeExecSpecifier execSpecifier)
        : this(code, execSpecifier, new PackageSpecifierByText()) {}
      public TextContainer(Code code, ICodePackageSpecifier packageSpecifier)
        : this(code, new ExecSpecifierByText(), packageSpecifier) {}

      public TransformerStack Transformers { get; }

      public bool Transform()
      {
        if (IsReadOnly) throw new ReadOnlyTextException();
        // Runs the whole stack over the current text with a fresh BuildContext and replaces the
        // text only when a transform took place. Read-only text throws.
        if (Transformers.Transform(new BuildContext(), m_code, GetText(), out var xformed))
        {
          SetText(xformed, false);
          return true;
        }
        return false;
      }

      public bool Transform(ITextTransformer transformer)
      {
        if (transformer is null)   throw new ArgumentNullException(nameof(transformer));
        if (IsReadOnly) throw new ReadOnlyTextException();
        if (transformer.Transform(new BuildContext(), m_code, GetText(), out var xformed))
        {
          SetText(xformed, true);
          return true;
        }
        return false;
      }

      public bool TryGetTransformed(BuildContext context, out string xformedSource)
      {
        // When the build context carries a storage state, the text read from that state is
        // transformed instead of the live text, so the build works from that snapshot.
        if (context.StorageState is { } storageState)
        {
          var state = m_code.m_storageSerializer.Read(storageState, m_code);
          return Transformers.Transform(context, m_code, state.Text, out xformedSource);
        }
        return Transformers.Transform(context, m_code, GetText(), out xformedSource);
      }

      public bool TryGetTransformed(int position, out string xformedSource, out int xformedPosition)
      {
        // Maps a caret position in the original text to its position in the transformed text.
        return Transformers.Support.Transform(m_code, GetText(), position, out xformedSource, out xformedPosition);
      }

      protected override bool Transform(string text, out string xformed)
      {
        return Transformers.Transform(new BuildContext(), m_code, text, out xformed);
      }

      /// <summary>
      /// Parsed once and reused; OnTextChanged clears the cache.
      /// </summary>
      public ExecSpecifierResult GetExecSpecs() => m_currentExecSpecs ??= m_execSpecifier.Specify(m_code);

      public bool ContainsPackageSpec(PackageSpec pkgSpec)
        => QueryPackageSpecs().Entries.Any(ps => ps.Directive.SpecSet.Contains(pkgSpec));
      /// <summary>
      /// Merges entries and diagnostics from this code and from every referenced source, which
      /// covers computed sources first and explicit ones second. The hash sets drop duplicates
      /// shared by several sources.
      /// </summary>
      public PackageSpecifierResult QueryPackageSpecs()
      {
        var entries = new HashSet<PackageSpecEntry>();
        var diag = new HashSet<Diagnostic>();
        var query = m_packageSpecifier.Specify(m_code);
        entries.UnionWith(query.Entries);
        diag.UnionWith(query.Diagnostics);
        foreach (var source in References)
        {
          query = m_packageSpecifier.Specify(source);
          entries.UnionWith(query.Entries);
          diag.UnionWith(query.Diagnostics);
        }
        return new PackageSpecifierResult(m_code, entries, diag);
      }
      public TextChange Set(PackageSpecSet pkgSpecSet)
      {
        // Lets the package specifier turn the spec set into directive entries for this code, then
        // writes them with Set(IEnumerable<PackageSpecEntry>).
        var spec = m_packageSpecifier.Specify(m_code, pkgSpecSet);
        return Set(spec.Entries);
      }
      public TextChange Set(IEnumerable<PackageSpecSet> pkgSpecSets)
      {
        var specs = new HashSet<PackageSpecEntry>();
        foreach (var pkgSpecSet in pkgSpecSets)
        {
          var spec = m_packageSpecifier.Specify(m_code, pkgSpecSet);
          specs.UnionWith(spec.Entries);
        }
        return Set(specs);
      }
      public TextChange Set(PackageSpecDirective pkgSpecDirective)
      {
        var spec = m_packageSpecifier.Specify(m_code, pkgSpecDirective);
        return Set(spec.Entries);
      }
      public TextChange Set(IEnumerable<PackageSpecDirective> pkgSpecDirectives)
      {
        var specs = new HashSet<PackageSpecEntry>();
        foreach (var pkgSpecDirective in pkgSpecDirectives)
        {
          var spec = m_packageSpecifier.Specify(m_code, pkgSpecDirective);
          specs.UnionWith(spec.Entries);
        }
        return Set(specs);
      }
      public TextChange Set(PackageSpecEntry pkgSpecEntry)
      {
        var directive = pkgSpecEntry.Directive.Text;
        var position = pkgSpecEntry.Range.Start;
        var patch = m_code.Text.GetPatchToPosition(position);
        // When the patch to the position adds nothing, a line ending is appended to the directive
        // so that the text that follows starts on its own line. Both patches are applied in one
        // change.
        directive = !string.IsNullOrEmpty(patch.Text) ? directive : directive + GetText().GetLineEnding();
        return base.Set
        (
          new[] { patch, TextPatch.Insert(position, directive) }
        );
      }
      /// <summary>
      /// An empty input makes no change. Otherwise the directives are joined with the text's own
      /// line ending and inserted at the first entry's start: two entries d1 and d2 become d1, eol,
      /// d2, plus a trailing eol when the patch is empty.
      /// </summary>
      public TextChange Set(IEnumerable<PackageSpecEntry> pkgSpecEntries)
      {
        var entries = pkgSpecEntries.ToArray();
        if (entries.Length == 0)
          return TextChange.NoChange;

        var lineEnding = GetText().GetLineEnding();
        var directive = string.Join
        (
          lineEnding,
          entries.Select(e => e.Directive.Text)
        );
        var position = entries[0].Range.Start;
        var patch = m_code.Text.GetPatchToPosition(position);
        directive = !string.IsNullOrEmpty(patch.Text) ? directive : directive + lineEnding;

        return base.Set
        (
          new[] { patch, TextPatch.Insert(position, directive) }
        );
      }

      public SpecifierSet Specifiers { get; }

      /// <summary>
      /// The first specifier able to produce the requested result type answers. Hash set order is
      /// unspecified, so with two capable specifiers the choice between them is not fixed.
      /// </summary>
      public class SpecifierSet : IEnumerable<ICodeSpecifier>
      {
        protected readonly Code m_code;
        protected readonly HashSet<ICodeSpecifier> m_specifiers = new HashSet<ICodeSpecifier>();

        public SpecifierSet(Code code)
        {
          m_code = code;
        }

        public bool TrySpecify<TResult>(out TResult result)
        {
          result = default;
          foreach (var specifier in m_specifiers)
          {
            if (specifier.Specifies<TResult>())
            {
              result = (TResult) specifier.Specify(m_code);
              return true;
            }
          }
          return false;
        }

        /// <summary>
        /// Unlike TrySpecify, a missing specifier throws a CodeException naming the result type.
        /// </summary>
        public TResult Specify<TResult>() where TResult : CodeSpecifierResult
        {
          foreach (var specifier in m_specifiers)
          {
            if (specifier.Specifies<TResult>())
              return (TResult) specifier.Specify(m_code);
          }
          throw new CodeException($"No specifiers provide result of type {typeof(TResult)}");
        }

        public int Count => m_specifiers.Count;
        public bool Contains(ICodeSpecifier specifier) => m_specifiers.Contains(specifier);
        public bool Add(ICodeSpecifier specifier) => m_specifiers.Add(specifier);
        public bool Remove(ICodeSpecifier specifier) => m_specifiers.Remove(specifier);
        public void Clear() => m_specifiers.Clear();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public IEnumerator<ICodeSpecifier> GetEnumerator() => m_specifiers.GetEnumerator();
      }

      public TextReferenceSet References { get; }

      /// <summary>
      /// Explicit extra sources for package queries. Every change reaches the code's
      /// OnTextReferencesChanged, which expires the signature and both package caches.
      /// </summary>
      public class TextReferenceSet : IEnumerable<SourceCode>
      {
        protected readonly Code m_code;
        protected readonly HashSet<SourceCode> m_refs = new HashSet<SourceCode>();
        public TextReferenceSet(Code code)
        {
          m_code = code;
        }
        public bool Add(SourceCode source)
        {
          if (m_refs.Add(source))
          {
            OnSetChanged();
            return true;
          }
          return false;
        }
        public bool AddRange(IEnumerable<SourceCode> sources)
        {
          bool changed = false;
          foreach (var source in sources)
            changed |= m_refs.Add(source);
          if (changed)
            OnSetChanged();
          return changed;
        }
        /// <summary>
        /// Returns true when the set ends up different or previously had entries. Replacing two
        /// sources with none clears them, adds nothing, raises the change once and returns true.
        /// </summary>
        public bool Set(IEnumerable<SourceCode> sources)
        {
          var hadRefs = m_refs.Count > 0;
          m_refs.Clear();
          if (AddRange(sources))
            return true;
          if (hadRefs)
            OnSetChanged();
          return hadRefs;
        }
        public bool Remove(SourceCode source)
        {
          if (m_refs.Remove(source))
          {
            OnSetChanged();
            return true;
          }
          return false;
        }
        public bool RemoveRange(IEnumerable<SourceCode> sources)
        {
          bool changed = false;
          foreach (var source in sources)
            changed |= m_refs.Remove(source);
          if (changed)
            OnSetChanged();
          return changed;
        }
        /// <summary>
        /// Raises the change even when the set was already empty.
        /// </summary>
        public void Clear()
        {
          m_refs.Clear();
          OnSetChanged();
        }
        protected virtual void OnSetChanged()
        {
          m_code.OnTextReferencesChanged();
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public IEnumerator<SourceCode> GetEnumerator()
        {
          // Enumerates sources computed by the code first and explicitly added ones after them.
          foreach (var source in m_code.GetReferencedSources())
            yield return source;
          foreach (var source in m_refs)
            yield return source;
        }
      }

      protected override void OnTextReadOnlyChanged()
      {
        m_code.OnTextReadOnlyChanged();
        // The previous value is derived as the inverse of the current read-only flag.
        ReadOnlySet?.Invoke(m_code, new TextReadOnlySetEventArgs(!m_readonly));
      }

      protected override void OnTextChanged(TextChange change)
      {
        // Cached exec specs are dropped before any handler runs, so handlers already see specs
        // parsed from the new text.
        m_currentExecSpecs = null;
        m_code.OnTextChanged(change);
        Changed?.Invoke(m_code, new TextChangedArgs(change));
      }
    }
    public TextContainer Text { get; private set; }
    string ICode.Text => (string) Text;
    public virtual LanguageSpec GetSyntaxLanguageSpec() => Language.Id;
    /// <summary>
    /// Falls back to the untransformed text when the transformers report no transformation.
    /// </summary>
    protected string TransformText(BuildContext context)
    {
      return Text.TryGetTransformed(context, out var xformed) ? xformed : (string) Text;
    }

    protected virtual TextContainer CreateTextContainer() => new TextContainer(this);

    protected virtual IEnumerable<SourceCode> GetReferencedSources()
      => Enumerable.Empty<SourceCode>();

    protected virtual void OnTextReferencesChanged()
    {
      ExpireSignatureAndRestoreCache();
    }

    protected virtual void OnTextReadOnlyChanged()
    {
    }

    /// <summary>
    /// Only the entry cache is expired, so GetRestoreStatus can still compare new directives with
    /// what was restored.
    /// </summary>
    protected virtual void OnTextChanged(TextChange args)
    {
      ExpireSignatureAndRestoreEntriesCache();
    }
    #endregion

    #region LanguageLibrarySet

    public LanguageLibrarySet Libraries { get; }

    /// <summary>
    /// Both Add and Set filter libraries through the code's CanUseLibrary. Every set change reaches
    /// a code hook, which expires the signature and both package caches, before the Changed event
    /// fires.
    /// </summary>
    public class LanguageLibrarySet : LanguageLibrarySet<ILanguageLibrary>
    {
      protected readonly Code m_code;
      public event CodeEventHandler<EventArgs> Changed;

      /// <summary>
      /// The folder that libraries build into during package restore. Reads go through the
      /// overridable GetBuildPath.
      /// </summary>
      public string BuildPath
      {
        get => GetBuildPath();
        set
        {
          m_buildPath = value;
          OnBuildPathChanged();
        }
      }
      protected string m_buildPath = string.Empty;


      public LanguageLibrarySet(Code code) => m_code = code;

      public override bool Add(ILanguageLibrary library)
      {
        return m_code.CanUseLibrary(library) && base.Add(library);
      }

      public override void Set(IEnumerable<ILanguageLibrary> libraries)
      {
        var filterLibs = new List<ILanguageLibrary>();
        foreach (var library in libraries)
        {
          if (m_code.CanUseLibrary(library))
            filterLibs.Add(library);
        }
        base.Set(filterLibs);
      }

      protected override void OnSetChanged(EventArgs args)
      {
        switch (args.Kind)
        {
          case EventArgs.Kinds.Added:   m_code.OnLibraryAdded(args.Library); break;
          case EventArgs.Kinds.Removed: m_code.OnLibraryRemoved(args.Library); break;
          case EventArgs.Kinds.Changed: m_code.OnLibraryChanged(args.Library); break;
          case EventArgs.Kinds.Reset:   m_code.OnLibrariesReset(); break;
          default: break;
        }
        Changed?.Invoke(m_code, args);
      }

      protected virtual string GetBuildPath() => m_buildPath;
      protected virtual void OnBuildPathChanged() { }
    }

    protected virtual LanguageLibrarySet CreateLanguageLibrarySet() => new LanguageLibrarySet(this);

    protected virtual bool CanUseLibrary(ILanguageLibrary library)
    {
      // Compiled libraries are accepted for any language; every other library must match the
      // code's language id.
      if (library is ICompiledLanguageLibrary)
        return true;
      if (library.LanguageSpec.Matches(Language.Id))
        return true;
      return false;
    }

    protected virtual void OnLibraryAdded(ILanguageLibrary library) => ExpireSignatureAndRestoreCache();
    protected virtual void OnLibraryRemoved(ILanguageLibrary library) => ExpireSignatureAndRestoreCache();
    protected virtual void OnLibraryChanged(ILanguageLibrary library) => ExpireSignatureAndRestoreCache();
    protected virtual void OnLibrariesReset() => ExpireSignatureAndRestoreCache();
    #endregion

    #region Marshalling

    /// <summary>
    /// The base code does no marshalling of its own: both flags are false and the marshaller
    /// methods throw NotSupportedException.
    /// </summary>
    public virtual bool CanMarsh => false;
    public virtual bool CanMarshLists => false;
    public virtual object Marsh(ConvertDirection direction, object data)
    {
      throw new NotSupportedException();
    }
    public virtual IParamValueMarshaller CreateListMarshaller()
    {
      throw new NotSupportedException();
    }
    public virtual IParamValueMarshaller CreateListMarshaller(IParamValueConverter itemConverter)
    {
      throw new NotSupportedException();
    }
    #endregion

    #region Parameters

    IEnumerable<Param> ICode.Inputs => Inputs.Parameters;
    IEnumerable<Param> ICode.Outputs => Outputs.Parameters;

    /// <inheritdoc/>
    public ParamSet Inputs { get; private set; }

    /// <inheritdoc/>
    public ParamSet Outputs { get; private set; }

    protected virtual ParamSet CreateInputParamSet() => new ParamSet(this, ConvertDirection.Incoming);
    protected virtual ParamSet CreateInputParamSet(IEnumerable<Param> parameters)
      => new ParamSet(this, parameters, ConvertDirection.Incoming);

    protected virtual ParamSet CreateOutputParamSet() => new ParamSet(this, ConvertDirection.Outgoing);
    protected virtual ParamSet CreateOutputParamSet(IEnumerable<Param> parameters)
      => new ParamSet(this, parameters, ConvertDirection.Outgoing);

    /// <summary>
    /// Parameter changes expire only the signature; package caches are unaffected.
    /// </summary>
    protected virtual void OnParamsChanged()
    {
      ExpireSignature();
    }
    /// <summary>
    /// Every mutation that changes the underlying set calls back into the owning code, which
    /// expires the signature, and then raises Changed.
    /// </summary>
    public class ParamSet : ParamSet<Param>
    {
      protected readonly Code m_code;
      public event CodeEventHandler Changed;

      public ParamSet(Code code, ConvertDirection direction) : base(direction) => m_code = code;
      public ParamSet(Code code, IEnumerable<Param> parameters, ConvertDirection direction)
        : base(parameters, direction) => m_code = code;

      public bool Add(Param parameter)
      {
        if (m_params.Add(parameter))
        {
          OnParamsChanged();
          return true;
        }
        return false;
      }

      public bool Add(string name)
      {
        return Add(new Param(name, true));
      }

      public bool Add(string name, Type type)
      {
        return Add(new Param(name, type, true));
      }

      /// <summary>
      /// The sequence is enumerated twice, once by Any and once by the loop. The notification fires
      /// once, after the whole batch, and only if at least one parameter was new.
      /// </summary>
      public bool Add(IEnumerable<Param> parameters)
      {
        if(parameters.Any())
        {
          bool changed = false;
          foreach (var parameter in parameters)
            changed |= m_params.Add(parameter);
          if (changed)
          {
            OnParamsChanged();
            return true;
          }
        }
        return false;
      }
      
      public bool Add(IEnumerable<string> names)
      {
        if (names.Any())
        {
          bool changed = false;
          foreach (var name in names)
            changed |= m_params.Add(new Param(name, true));
          if (changed)
          {
            OnParamsChanged();
            return true;
          }
        }
        return false;
      }

      public bool Set(IEnumerable<Param> parameters)
      {
        // SetEquals ignores order and duplicates, so assigning the same parameters in another
        // order changes nothing and raises nothing.
        if (m_params.SetEquals(parameters))
          return false;

        m_params.Clear();
        foreach (var parameter in parameters)
          m_params.Add(parameter);
        OnParamsChanged();
        return true;
      }

      public bool Set(IEnumerable<string> names)
      {
        return Set(names.Select(n => new Param(n, true)));
      }

      public bool Remove(Param item)
      {
        if (m_params.Remove(item))
        {
          OnParamsChanged();
          return true;
        }
        return false;
      }
      /// <summary>
      /// Looks the parameter up by name first; an unknown name returns false without notifying.
      /// </summary>
      public bool Remove(string name)
      {
        if (TryGet(name, out var par))
        {
          m_params.Remove(par!);
          OnParamsChanged();
          return true;
        }
        return false;
      }

      /// <summary>
      /// Notifies even when the set was already empty.
      /// </summary>
      public void Clear()
      {
        m_params.Clear();
        OnParamsChanged();
      }

      protected override void OnParamsChanged()
      {
        m_code.OnParamsChanged();
        Changed?.Invoke(m_code);
      }
    }

    /// <summary>
    /// The parameter type comes from the runtime type of the current value, with ParamType.Any for
    /// a null value. An input x holding 3 becomes a parameter x of type Int32.
    /// </summary>
    private IEnumerable<Param> GetParams(ParamValueSet paramSet)
    {
      foreach (var n in paramSet.Parameters)
      {
        var t = paramSet.Get(n)?.GetType();
        if (t is null) yield return new Param(n, ParamType.Any, true);
        else yield return new Param(n, t, true);
      }
    }
    #endregion

    #region References

    /// <inheritdoc/>
    public ReferenceSet References { get; }

    /// <summary>
    /// Reference changes go to the code's hooks, which expire the signature but leave the package
    /// caches intact.
    /// </summary>
    public class ReferenceSet : CompileReferenceSet
    {
      protected readonly Code m_code;
      public ReferenceSet(Code code) => m_code = code;
      protected override void Set(IEnumerable<CompileReference> references, TargetFramework.Kinds framework)
      {
        base.Set(references, framework);
        m_code.OnReferencesReset();
      }
      protected override bool Add(CompileReference item, TargetFramework.Kinds framework)
      {
        if (base.Add(item, framework))
        {
          m_code.OnReferenceAdded(item);
          return true;
        }
        return false;
      }
      protected override bool Remove(CompileReference item, TargetFramework.Kinds framework)
      {
        if (base.Remove(item, framework))
        {
          m_code.OnReferenceRemoved(item);
          return true;
        }
        return false;
      }
    }

    protected virtual ReferenceSet CreateReferenceSet() => new ReferenceSet(this);

    protected virtual void OnReferenceAdded(CompileReference item) { ExpireSignature(); }
    protected virtual void OnReferenceRemoved(CompileReference item) { ExpireSignature(); }
    protected virtual void OnReferencesReset() { ExpireSignature(); }
    #endregion

    #region This

    /// <summary>
    /// A view of this code exposing its id, URI, local path and current run context.
    /// </summary>
    protected IThisCode This { get; }
    protected virtual IThisCode CreateSelf() => new ThisCode(this);
    protected class ThisCode : IThisCode
    {
      protected Code m_code;
      public ThisCode(Code code) => m_code = code;
      public Guid Id => m_code.Id;
      public Uri Uri => m_code.Uri;
      /// <summary>
      /// Uri falls back to the stage storage; an empty string is returned only when that yields
      /// null.
      /// </summary>
      public string Path => m_code.Uri?.ToNormPath() ?? string.Empty;

      public bool TryGetContext(out RunContext context)
      {
        // Uses the calling thread's context when it is a RunContext; a build context is not, and
        // neither is a missing one. It then falls back to the context of the active run group, if
        // that group has one.
        context = m_code.m_contexts.CurrentContext as RunContext;
        if (context is null && m_code.m_runGroup is { } runGroup && runGroup.HasContext)
          context = runGroup.Context;
        return context is not null;
      }
    }
    #endregion
  }
}
