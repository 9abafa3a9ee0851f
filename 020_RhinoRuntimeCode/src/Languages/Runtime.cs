using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// This is the base for language runtimes. It keeps the compile references itself and leaves
  /// package and runtime operations to subclasses.
  /// </summary>
  public abstract class Runtime : IRuntime, IPackageSite
  {
    /// <summary>
    /// This is a set, so adding the same reference twice keeps a single entry.
    /// </summary>
    protected HashSet<CompileReference> m_refs = new HashSet<CompileReference>();

    #region Implementation >> Access

    /// <summary>
    /// Help class that assists in managing access to the runtime pipeline that have been decorated
    /// with this information.
    /// </summary>
    protected class Access
    {
      readonly string _id;
      readonly Mutex _mutex;

      /// <summary>
      /// Runs the specified module task that has been decorated with this information.
      /// </summary>
      /// <typeparam name="TResult"></typeparam>
      /// <param name="id">The identifier that must be unique per runtime instance that is sharing the same cache.</param>
      /// <param name="task">The module task to perform.</param>
      public static TResult Run<TResult>(string id, Func<bool, bool, TResult> task)
      {
        // A new Access is made per call because Release disposes its mutex, so one instance serves
        // exactly one Execute.
        var access = new Access(id);
        return access.Execute(task);
      }

      /// <summary>
      /// Runs the specified action that has been decorated with this information.
      /// </summary>
      /// <param name="id">The identifier that must be unique per runtime instance that is sharing the same cache.</param>
      /// <param name="task">The module task to perform.</param>
      public static void Run(string id, Action<bool, bool> task)
      {
        var access = new Access(id);
        access.Execute(
          (f, a) =>
          {
            task(f, a);
            // The result is discarded; this only adapts the action to the Func-based Execute.
            return default(object);
          });
      }

      /// <summary>
      /// Initializes a new instance of the <see cref="Access"/> class.
      /// </summary>
      /// <param name="id"></param>
      private Access(string id)
      {
        _id = id;
        // The Global\ prefix makes the named mutex visible to processes in every session, so all
        // runtimes using the same cache id contend for one lock.
        _mutex = new Mutex(false, $@"Global\{_id}");
      }

      /// <summary>
      /// Decorates the specified task.
      /// </summary>
      /// <typeparam name="TResult"></typeparam>
      /// <param name="task"></param>
      /// <returns></returns>
      TResult Execute<TResult>(Func<bool, bool, TResult> task)
      {
        Wait(out var isFirst, out var wasAbandoned);

        try
        {
          // isFirst is true only when the lock was free on the first try. wasAbandoned is true
          // when the previous holder exited while still holding it.
          return task(isFirst, wasAbandoned);
        }
        finally
        {
          // This runs even when the task throws, so this process never keeps holding the lock
          // afterwards.
          Release();
        }
      }

      void Wait(out bool isFirst, out bool wasAbandoned)
      {
        isFirst = true;
        wasAbandoned = false;
        RhinoCode.Logger.Debug($"Waiting for access to runtime cache \"{_id}\"");

        try
        {
          // A zero timeout probes without blocking. Only a failed probe marks the caller as not
          // first, and it then waits with no timeout.
          if (!_mutex.WaitOne(0))
          {
            isFirst = false;
            _mutex.WaitOne();
          }
        }
        catch (AbandonedMutexException)
        {
          // An AbandonedMutexException still grants ownership of the mutex, so the task runs and
          // Release still has to be called.
          isFirst = false;
          wasAbandoned = true;
          RhinoCode.Logger.Warn($"Previous holder of runtime cache \"{_id}\" exited without releasing access");
        }

        RhinoCode.Logger.Debug($"Acquired access to runtime cache \"{_id}\" (first: {isFirst})");
      }

      void Release()
      {
        _mutex?.ReleaseMutex();
        _mutex?.Dispose();
        RhinoCode.Logger.Debug($"Released access to runtime cache \"{_id}\"");
      }

    }

    #endregion

    #region Interface >> IRuntime

    public abstract CultureInfo CurrentCulture { get; set; }

    public abstract string AddPackage(RuntimePackage package);

    public abstract void Reload();

    public abstract void Reset();

    public abstract IEnumerable<Assembly> GetGeneratedAssemblies();

    #endregion

    #region Interface >> IPackageSite

    public abstract PackageSiteState SiteState { get; }

    public abstract bool Contains(PackageSpec pkgSpec);

    public abstract IPackage QueryPackage(PackageSpec pkgSpec);

    public abstract IEnumerable<IPackage> QueryPackages();

    public abstract IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs);

    public abstract IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress);

    public abstract IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs);

    public abstract IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress);

    public abstract IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec);

    public abstract IEnumerable<string> GetPackageLibraries(PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture);

    public abstract IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec);

    public abstract IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path);

    public virtual IEnumerable<CompileReference> GetReferences(TargetFramework framework)
    {
      // The base ignores the framework and returns every reference added so far.
      return m_refs.AsEnumerable();
    }

    public void AddReference(CompileReference reference) => m_refs.Add(reference);

    #endregion
  }
}
