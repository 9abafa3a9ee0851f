/*
 * Carries per-build settings on top of BuildOptions: an identity, cache policy, package restore
 * flag, storage state, progress reporter and an optional profiler. The constructors all take the
 * Run build kind unless another is given, and each sets Id except the BuildOptions one. The copy
 * constructor carries every setting across, including the same profiler and reporter instances.
 * Build timing is read back through LastBuildTimeSpan, which looks up the BUILD_STEP entry in the
 * profiler.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    public class BuildContext : BuildOptions, IDisposable
    {
        /// <summary>
        /// Builds a version from local time. Revision counts whole days since the fixed start date,
        /// so 100.6 days gives 100. Build is seconds since midnight halved, so
        /// noon gives 21600 and the value never exceeds 43200.
        /// </summary>
        public static Version GetVersionFromTimeStamp(int major, int minor)
        {
            var start = new DateTime(2000, 1, 1);
            var now = DateTime.Now;
            var revision = (now - start).Days;
            var build = Convert.ToInt32(now.TimeOfDay.TotalSeconds / 2);
            return new Version(major, minor, revision, build);
        }

        /// <summary>
        /// Null while metrics are off; CollectPerformanceMetrics switches it between null and a
        /// fresh PerfMonitor.
        /// </summary>
        protected internal PerfMonitor Profiler;

        /// <summary>
        /// Key of the profiler entry that LastBuildTimeSpan reads as the build duration.
        /// </summary>
        internal const int BUILD_STEP = 0;
        

        #region Members

        public bool SaveCode { get; set; }

        public Storage.StorageState StorageState { get; set; }

        public ProgressReporter ProgressReporter { get; set; }
        public bool HasProgressReporter => ProgressReporter != null;
        #endregion

        #region Constructors
        public BuildContext() : this(BuildKind.Run)
        {
        }
        public BuildContext(string name) : this(BuildKind.Run, name)
        {
        }
        public BuildContext(ContextIdentity contextId) : this(BuildKind.Run, contextId)
        {
        }

        /// <summary>
        /// Keeps ContextIdentity.Empty only when the BuildOptions constructor is used, because that
        /// is the only constructor that does not assign Id.
        /// </summary>
        public ContextIdentity Id { get; protected set; } = ContextIdentity.Empty;
        public CachePolicy CachePolicy { get; set; } = CachePolicy.CacheUnique;

        public bool RestorePackages { get; set; } = true;

        public BuildContext(BuildKind buildKind) : base(buildKind)
        {
            Id = new ContextIdentity();
        }

        public BuildContext(BuildKind buildKind, string name) : base(buildKind)
        {
            Id = new ContextIdentity(name);
        }
        public BuildContext(BuildKind buildKind, ContextIdentity contextId) : base(buildKind)
        {
            Id = contextId;
        }

        /// <summary>
        /// Profiler and ProgressReporter are copied as references, so the copy and the source share
        /// one monitor and one reporter.
        /// </summary>
        public BuildContext(BuildContext context) : base(context)
        {
            Id = context.Id;
            CachePolicy = context.CachePolicy;
            RestorePackages = context.RestorePackages;
            SaveCode = context.SaveCode;
            StorageState = context.StorageState;
            ProgressReporter = context.ProgressReporter;
            Profiler = context.Profiler;
        }

        /// <summary>
        /// Only the base options are taken; Id, CachePolicy and RestorePackages keep their
        /// initializer defaults.
        /// </summary>
        public BuildContext(BuildOptions options) : base(options) { }


        #endregion

        #region Methods

        /// <summary>
        /// Replaces the identity with a new one built from the name; unlike the overload below, the
        /// name is not checked for null here.
        /// </summary>
        public void Rename(string name)
        {
            Id = new ContextIdentity(name);
        }

        public void Rename(ContextIdentity contextId)
        {
            if (contextId is null)
            {
                throw new ArgumentNullException(nameof(contextId));
            }

            Id = contextId;
        }

        public bool CollectPerformanceMetrics
        {
            get => Profiler != null;
            // Setting true always creates a new PerfMonitor, so doing it while metrics are already
            // on drops everything recorded so far.
            set => Profiler = value 
                ? new PerfMonitor() 
                : null
            ;
        }
        public TimeSpan LastBuildTimeSpan
        {
            get
            {
                // Returns TimeSpan.Zero both when metrics are off and when no build step has been
                // recorded yet.
                if (CollectPerformanceMetrics && Profiler.TryGetTimeSpan(BUILD_STEP, out var timeSpan))
                {
                    return timeSpan;
                }

                return TimeSpan.Zero;
            }
        }

        public void ResetMetrics()
        {
            // No effect when metrics are off.
            Profiler?.Reset();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
        #endregion
    }
}
