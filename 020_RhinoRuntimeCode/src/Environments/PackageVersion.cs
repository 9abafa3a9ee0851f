using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>
    /// Variant of <see cref="PackageVersionSpec"/> that holds a concrete version.
    /// </summary>
    public class PackageVersion : PackageVersionSpec
    {
        /// <summary>
        /// Any exception thrown while parsing becomes false with a null result.
        /// </summary>
        public static bool TryParse(string versionStr, out PackageVersion version)
        {
            version = null;

            try
            {
                version = new PackageVersion(versionStr);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Only Major is set. The text is built with -1 for minor, patch and build, and the other
        /// properties keep the base defaults.
        /// </summary>
        public static PackageVersion Zero { get; } = new PackageVersion(0);

        /// <summary>
        /// Protected constructor that is only used by deserializaiton routines
        /// </summary>
        [DataConstructor]
        protected PackageVersion() { }

        /// <summary>
        /// Creates version spec with major.
        /// </summary>
        /// <param name="major">Major field</param>
        public PackageVersion(int major)
        {
            if (major < 0)
            {
                throw new ArgumentException("Major can not be less than zero");
            }

            // -1 and a null prerelease are passed for the parts this overload does not take. The
            // text is built from the arguments before the properties are assigned.
            m_spec = ToVersionString(
                major,
                -1,
                -1,
                null,
                -1);

            // Minor, Patch, PreRelease and Build stay at whatever the base class gives them.
            Major = major;
        }

        /// <summary>
        /// Creates version spec with major and minor.
        /// </summary>
        /// <param name="major">Major field</param>
        /// <param name="minor">Minor field</param>
        public PackageVersion(int major, int minor)
        {
            if (major < 0)
            {
                throw new ArgumentException("Major can not be less than zero");
            }

            if (minor < 0)
            {
                throw new ArgumentException("Minor can not be less than zero");
            }

            m_spec = ToVersionString(
                major,
                minor,
                -1,
                null,
                -1);

            Major = major;
            Minor = minor;
        }

        /// <summary>
        /// Creates version spec with major, minor and prerelease.
        /// </summary>
        /// <param name="major">Major field</param>
        /// <param name="minor">Minor field</param>
        /// <param name="prerelease">PreRelease field</param>
        public PackageVersion(int major, int minor, string prerelease)
        {
            if (major < 0)
            {
                throw new ArgumentException("Major can not be less than zero");
            }

            if (minor < 0)
            {
                throw new ArgumentException("Minor can not be less than zero");
            }

            if (string.IsNullOrWhiteSpace(prerelease))
            {
                throw new ArgumentException("PreRelease can not be empty or whitespace");
            }

            m_spec = ToVersionString(
                major,
                minor,
                -1,
                prerelease,
                -1);

            Major = major;
            Minor = minor;
            PreRelease = prerelease;
        }

        /// <summary>
        /// Creates version spec with major, minor and patch.
        /// </summary>
        /// <param name="major">Major field</param>
        /// <param name="minor">Minor field</param>
        /// <param name="patch">Patch field</param>
        public PackageVersion(int major, int minor, int patch)
        {
            if (major < 0)
            {
                throw new ArgumentException("Major can not be less than zero");
            }

            if (minor < 0)
            {
                throw new ArgumentException("Minor can not be less than zero");
            }

            if (patch < 0)
            {
                throw new ArgumentException("Patch can not be less than zero");
            }

            m_spec = ToVersionString(
                major,
                minor,
                patch,
                null,
                -1);

            Major = major;
            Minor = minor;
            Patch = patch;
        }

        /// <summary>
        /// Creates version spec with major, minor, patch and prerelease.
        /// </summary>
        /// <param name="major">Major field</param>
        /// <param name="minor">Minor field</param>
        /// <param name="patch">Patch field</param>
        /// <param name="prerelease">PreRelease field</param>
        public PackageVersion(int major, int minor, int patch, string prerelease)
        {
            if (major < 0)
            {
                throw new ArgumentException("Major can not be less than zero");
            }

            if (minor < 0)
            {
                throw new ArgumentException("Minor can not be less than zero");
            }

            if (patch < 0)
            {
                throw new ArgumentException("Patch can not be less than zero");
            }

            if (string.IsNullOrWhiteSpace(prerelease))
            {
                throw new ArgumentException("PreRelease can not be empty or whitespace");
            }

            m_spec = ToVersionString(
                 major,
                 minor,
                 patch,
                 prerelease,
                 -1);

            Major = major;
            Minor = minor;
            Patch = patch;
            PreRelease = prerelease;
        }

        /// <summary>
        /// Creates version spec with major, minor, patch, prerelease and build.
        /// </summary>
        /// <param name="major">Major field</param>
        /// <param name="minor">Minor field</param>
        /// <param name="patch">Patch field</param>
        /// <param name="prerelease">PreRelease field</param>
        /// <param name="build">Build field</param>
        public PackageVersion(int major, int minor, int patch, string prerelease, int build)
        {
            if (major < 0)
            {
                throw new ArgumentException("Major can not be less than zero");
            }

            if (minor < 0)
            {
                throw new ArgumentException("Minor can not be less than zero");
            }

            if (patch < 0)
            {
                throw new ArgumentException("Patch can not be less than zero");
            }

            if (string.IsNullOrWhiteSpace(prerelease))
            {
                throw new ArgumentException("PreRelease can not be empty or whitespace");
            }

            if (build < 0)
            {
                throw new ArgumentException("Build can not be less than zero");
            }

            m_spec = ToVersionString(
                major,
                minor,
                patch,
                prerelease,
                build);

            Major = major;
            Minor = minor;
            Patch = patch;
            PreRelease = prerelease;
            Build = build;
        }

        /// <summary>
        /// Creates version spec with major, minor, patch and build.
        /// </summary>
        /// <param name="major">Major field</param>
        /// <param name="minor">Minor field</param>
        /// <param name="patch">Patch field</param>
        /// <param name="build">Build field</param>
        public PackageVersion(int major, int minor, int patch, int build)
        {
            if (major < 0)
            {
                throw new ArgumentException("Major can not be less than zero");
            }

            if (minor < 0)
            {
                throw new ArgumentException("Minor can not be less than zero");
            }

            if (patch < 0)
            {
                throw new ArgumentException("Patch can not be less than zero");
            }

            if (build < 0)
            {
                throw new ArgumentException("Build can not be less than zero");
            }

            // This overload passes an empty prerelease, where the overloads without one pass null.
            m_spec = ToVersionString(
                major,
                minor,
                patch,
                string.Empty,
                build);

            Major = major;
            Minor = minor;
            Patch = patch;
            Build = build;
        }

        /// <summary>
        /// Creates version spec from provided version specification string.
        /// </summary>
        /// <param name="version">Version specification</param>
        public PackageVersion(string version)
            : base(version)
        {
            // The base constructor parses the text first. The stored text is then rebuilt from the
            // parsed parts, so it need not equal the input string.
            m_spec = ToVersionString(Major, Minor, Patch, PreRelease, Build);
        }

        /// <summary>
        /// Creates version spec from provided version class by
        /// accessing version-major, version-minor, version-build-revision.
        /// Pre-release is set to empty string.
        /// </summary>
        /// <param name="version">Version with the numbers</param>
        public PackageVersion(Version version)
        {
            // System.Version reports -1 for parts not given. For example, new Version(1, 2) has
            // Build and Revision -1, so -1 reaches the text and those properties keep their
            // defaults. A null argument throws NullReferenceException.
            m_spec = ToVersionString(
                version.Major,
                version.Minor,
                version.Build,
                string.Empty,
                version.Revision);

            Major = version.Major > -1 ? version.Major : Major;
            Minor = version.Minor > -1 ? version.Minor : Minor;
            // System.Version's Build maps to Patch, and its Revision maps to Build.
            Patch = version.Build > -1 ? version.Build : Patch;
            Build = version.Revision > -1 ? version.Revision : Build;
        }

        /// <summary>
        /// Makes a copy of provided package version.
        /// </summary>
        /// <param name="version">Version to copy</param>
        public PackageVersion(PackageVersion version)
        {
            // The text is copied as it is, not rebuilt. Parts at -1 and an empty prerelease leave
            // this instance's defaults in place.
            m_spec = version.m_spec;

            Major = version.Major > -1 ? version.Major : Major;
            Minor = version.Minor > -1 ? version.Minor : Minor;
            Patch = version.Patch > -1 ? version.Patch : Patch;
            PreRelease = string.IsNullOrEmpty(version.PreRelease) ? PreRelease : version.PreRelease;
            Build = version.Build > -1 ? version.Build : Build;
        }
    }
}
