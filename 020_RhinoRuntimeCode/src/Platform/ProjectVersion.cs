using System;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a project version.
    /// </summary>
    public sealed class ProjectVersion
        : PackageVersion
    {
        /// <summary>
        /// Gets a empty or default version.
        /// </summary>
        public static ProjectVersion Empty { get; } = new ProjectVersion(0, 0);

        /// <summary>
        /// Gets the default new project version.
        /// </summary>
        public static ProjectVersion Default { get; } = new ProjectVersion(0, 1);

        /// <summary>
        /// Generates next patch from the current version.
        /// </summary>
        /// <param name="major">The next major version.</param>
        /// <param name="minor">The next minor version.</param>
        /// <returns>A new patched project version.</returns>
        public static ProjectVersion Next(uint major, uint minor = 0)
        {
            // The patch and build come from the clock. Next(1) called at 13:30:00 gives a patch of
            // 48600 s / 2 = 24300 and a build equal to the number of days since 2000-01-01.
            var nextPatch = NextPatch();
            return new ProjectVersion(major, minor, nextPatch.Patch, nextPatch.Build);
        }

        /// <summary>
        /// Gets the build version associated to this instance.
        /// </summary>
        public ProjectVersion BuildVersion
        {
            get;
            private set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        [DataConstructor]
        private ProjectVersion()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="major">The major value.</param>
        /// <param name="minor">The minor value.</param>
        public ProjectVersion(uint major, uint minor)
            : base(major, minor)
        {
            // BuildVersion always holds concrete patch and build values, and parts that are not
            // set are taken from the clock.
            BuildVersion = ResetBuildVersion();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="major">The major value.</param>
        /// <param name="minor">The minor value.</param>
        /// <param name="prerelease">The pre-release value.</param>
        public ProjectVersion(uint major, uint minor, string prerelease)
            : base(major, minor)
        {
            PreRelease = prerelease;
            BuildVersion = ResetBuildVersion();
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="major">The major value (must be zero or higher).</param>
        /// <param name="minor">The minor value (must be zero or higher).</param>
        /// <param name="patch">The patch value (must be higher than zero).</param>
        public ProjectVersion(uint major, uint minor, uint patch)
            : base(major, minor, patch)
        {
            // Public constructors reject a zero patch. The check runs after the base constructor
            // has already stored the values.
            if (patch == 0)
            {
                throw new ArgumentException("Patch can not be zero");
            }

            BuildVersion = ResetBuildVersion();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="major">The major value (must be zero or higher).</param>
        /// <param name="minor">The minor value (must be zero or higher).</param>
        /// <param name="patch">The patch value (must be higher than zero).</param>
        /// <param name="prerelease">The pre-release value.</param>
        public ProjectVersion(uint major, uint minor, uint patch, string prerelease)
            : base(major, minor, patch, prerelease)
        {
            if (patch == 0)
            {
                throw new ArgumentException("Patch can not be zero");
            }

            BuildVersion = ResetBuildVersion();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="major">The major value (must be zero or higher).</param>
        /// <param name="minor">The minor value (must be zero or higher).</param>
        /// <param name="patch">The patch value (must be higher than zero).</param>
        /// <param name="build">The build value (must be zero or higher).</param>
        public ProjectVersion(uint major, uint minor, uint patch, uint build)
            : base(major, minor, patch, build)
        {
            if (patch == 0)
            {
                throw new ArgumentException("Patch can not be zero");
            }

            BuildVersion = ResetBuildVersion();
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="major">The major value (must be zero or higher).</param>
        /// <param name="minor">The minor value (must be zero or higher).</param>
        /// <param name="patch">The patch value (must be higher than zero).</param>
        /// <param name="prerelease">The pre-release value.</param>
        /// <param name="build">The build value (must be zero or higher).</param>
        public ProjectVersion(uint major, uint minor, uint patch, string prerelease, uint build)
            : base(major, minor, patch, prerelease, build)
        {
            if (patch == 0)
            {
                throw new ArgumentException("Patch can not be zero");
            }

            BuildVersion = ResetBuildVersion();
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="major">The major value (must be zero or higher).</param>
        /// <param name="minor">The minor value (must be zero or higher).</param>
        /// <param name="patch">The patch value (must be higher than zero).</param>
        /// <param name="build">The build value (must be zero or higher).</param>
        /// <param name="prerelease">The pre-release value.</param>
        private ProjectVersion(uint major, uint minor, uint patch, uint build, string prerelease)
            : base(major, minor, patch, prerelease, build)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="version">A version</param>
        public ProjectVersion(Version version)
            : base(version)
        {
            BuildVersion = ResetBuildVersion();
        }

        /// <summary>
        /// Creates a new version with the specified patch version and set build version.
        /// </summary>
        /// <param name="patch">The patch version to set.</param>
        /// <param name="build">The build version to set as this instance build value</param>
        /// <returns>A new project version.</returns>
        public ProjectVersion WithPatch(uint patch, uint build)
        {
            BuildVersion = ResetBuildVersion(patch, build);
            return this;
        }

        /// <summary>
        /// Converts this instance to a compatible version instance.
        /// </summary>
        /// <returns>A new compatible version instance.</returns>
        public Version ToVersion()
        {
            // Built from BuildVersion, not from this instance's own parts, so parts that are not
            // set show their clock-derived values.
            return new Version(
                this.BuildVersion.Major,
                this.BuildVersion.Minor,
                this.BuildVersion.Patch,
                this.BuildVersion.Build);
        }

        private ProjectVersion ResetBuildVersion()
        {
            // A negative patch or build means the part is not set. Each missing part is filled
            // from the clock on its own, and parts that are set are kept.
            if (Patch < 0 || Build < 0)
            {
                var nextPatch = NextPatch();
                var patch = Patch < 0 ? nextPatch.Patch : (uint)Patch;
                var build = Build < 0 ? nextPatch.Build : (uint)Build;
                return ResetBuildVersion(patch, build);
            }

            return ResetBuildVersion((uint)Patch, (uint)Build);
        }

        private ProjectVersion ResetBuildVersion(uint patch, uint build)
        {
            // Negative major or minor values are clamped to zero so they can be cast to uint.
            var major = Major >= 0 ? (int)Major : 0;
            var minor = (uint)(Minor >= 0 ? Minor : 0);
            return new ProjectVersion(
                (uint)major,
                minor,
                patch,
                build,
                PreRelease);
        }

        private static (uint Patch, uint Build) NextPatch()
        {
            var origin = new DateTime(2000, 1, 1);
            var now = DateTime.Now;

            var diff = now.Ticks - origin.Ticks;
            // Half-seconds since midnight keep the patch within 0 to about 43200. For example,
            // 23:59:59 gives 43200.
            var seconds = Convert.ToUInt32(now.TimeOfDay.TotalSeconds / 2);
            // Convert.ToUInt32 rounds to the nearest whole day instead of truncating.
            var days = Convert.ToUInt32(new TimeSpan(diff).TotalDays);

            return (seconds, days);
        }

        /// <summary>
        /// Reads properties into the <see cref="ProjectVersion"/> class.
        /// </summary>
        /// <param name="reader">The <see cref="IReader"/> to be read.</param>
        public override void Read(IReader reader)
        {
            // If the text does not parse, the previous parts are kept, but BuildVersion is still
            // recomputed from them.
            if(PackageVersionSpec.TryParseSpec(reader.ReadString(), out int major, out int minor, out int patch, out string prerelease, out int build))
            {
                Major = major;
                Minor = minor;
                Patch = patch;
                PreRelease = prerelease;
                Build = build;
            }

            BuildVersion = ResetBuildVersion();
        }
    }
}
