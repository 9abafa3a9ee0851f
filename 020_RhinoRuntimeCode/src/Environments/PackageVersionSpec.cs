using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Text;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>
    /// Represents a version specification for packages
    /// </summary>
    public class PackageVersionSpec : ISerializable, IEquatable<PackageVersionSpec>, IComparable<PackageVersionSpec>, IComparable
    {
        /// <summary>
        /// Rule matching any version
        /// </summary>
        protected const string RULE_ANY = "*";

        /// <summary>
        /// Wraps the string constructor. Any exception it throws, including a format or validation
        /// ArgumentException, turns into a false result.
        /// </summary>
        public static bool TryParse(string spec, [NotNullWhen(true)] out PackageVersionSpec? versionSpec)
        {
            // Set before the attempt so that on failure the out value is null, as
            // NotNullWhen(true) requires.
            versionSpec = null;
            try
            {
                versionSpec = new PackageVersionSpec(spec);
                return true;
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Generates a version specification string.
        /// </summary>
        /// <remarks>
        /// Use "1", "1.2", "1.2.3", "1.2.3-*[+(*|{int})]", "1.2.3-somerelease[+(*|{int})]",
        /// dependent on whether or not a prerelease and/or build are given.
        /// </remarks>
        public static string ToVersionSpecString(int major, int minor = -1, int patch = -1, string? prerelease = null, int build = -1)
        {
            // A negative part means "unspecified", and every finer part after it is ignored.
            if (major < 0) { return "*"; } // A global version specification

            var spec = major.ToString();

            // Unlike the remark above, a major-only spec is written as "1.*" and never as a bare
            // "1".
            if (minor < 0) { return $"{spec}.*"; } // Any minor version of a given stable major release
            spec += $".{minor}";

            if (patch < 0) { return string.IsNullOrWhiteSpace(prerelease) ? $"{spec}.*" : $"{spec}.*-{prerelease}"; } // Any patch of a given stable minor release
            spec += $".{patch}";

            // A "*" prerelease ends the string and drops any build: (1,2,3,"*",7) gives "1.2.3-*".
            if (string.Equals(prerelease, "*", StringComparison.OrdinalIgnoreCase))
            {
                return $"{spec}-*";                  // Any prerelease of a given stable release
            }
            else if (!string.IsNullOrWhiteSpace(prerelease))
            {
                spec += $"-{prerelease}";              // Specific prerelease of a given stable release

                // (1,2,3,"beta",-1) gives "1.2.3-beta+*", and (1,2,3,"beta",4) gives
                // "1.2.3-beta+4".
                spec += build >= 0 ?
                    $"+{build}" :                      // Specific build of a specific prerelease of a given stable release
                    $"+*";                             // Any build of a given stable release

                return spec;
            }
            else
            {
                // With no prerelease, (1,2,3) gives "1.2.3+*" and (1,2,3,null,7) gives "1.2.3+7".
                if (build >= 0)
                {
                    return $"{spec}+{build}";          // Specific build of a given stable release
                }
                else
                {
                    return $"{spec}+*";                // Any build of a given stable release
                }
            }
        }
        /// <summary>
        /// Generates a version string.
        /// </summary>
        /// <remarks>
        /// Use "1", "1.2", "1.2.3", "1.2.3-pre.1+2", dependent on whether or not
        /// a prerelease and/or patch are given.
        /// </remarks>
        public static string ToVersionString(int major, int minor = -1, int patch = -1, string? prerelease = null, int build = -1)
        {
            // With no major there is no concrete version to write, so the result is empty.
            if (major < 0) { return string.Empty; }

            var spec = major.ToString();
            if (minor < 0) { return spec; }

            spec += $".{minor}";
            // "*" is a wildcard and never appears in a plain version string.
            var isprerelease = !string.IsNullOrWhiteSpace(prerelease) && !string.Equals(prerelease, "*", StringComparison.OrdinalIgnoreCase);
            // With no patch, the build is ignored: (1,2,-1,"rc",5) gives "1.2-rc".
            if (patch < 0)
            {
                return
                    !isprerelease ?
                    spec :
                    $"{spec}-{prerelease}";
            }

            spec += $".{patch}";
            if (isprerelease) { spec += $"-{prerelease}"; }
            // Only a build above zero is written, so (1,2,3,null,0) gives "1.2.3".
            if (build > 0) { spec += $"+{build}"; }
            return spec;
        }

        /// <summary>
        /// Version matching any version
        /// </summary>
        public static PackageVersionSpec Any { get; } = new PackageVersionSpec();

        /// <summary>
        /// Regex for parsing versions
        /// </summary>
        protected static readonly Regex s_versionFinder = new Regex(@"(?<major>\d+|\*)(\.(?<minor>\d+|\*))?(\.(?<patch>\d+|\*))?(\-(?<release>[^.\n\r\+]*))?((\+|\.)(?<build>[^.\n\r]*))?");

        #region Version Spec

        /// <summary>
        /// Major version
        /// </summary>
        public int Major { get; protected set; } = -1;
        /// <summary>
        /// Minor version
        /// </summary>
        public int Minor { get; protected set; } = -1;
        /// <summary>
        /// Patch version
        /// </summary>
        public int Patch { get; protected set; } = -1;
        /// <summary>
        /// Indicates if the version has a major version specification
        /// </summary>
        public bool HasMajor => Major > -1;
        /// <summary>
        /// Indicates if the version has a minor version specification
        /// </summary>
        public bool HasMinor => Minor > -1;
        /// <summary>
        /// Indicates if the version has a patch version specification
        /// </summary>
        public bool HasPatch => Patch > -1;

        /// <summary>
        /// The pre-release version
        /// </summary>
        public string PreRelease { get; protected set; } = string.Empty;
        /// <summary>
        /// The build version
        /// </summary>
        public int Build { get; protected set; } = -1;
        /// <summary>
        /// Indicates if the versions has a pre-release version specification 
        /// </summary>
        public bool HasPreRelease => !string.IsNullOrWhiteSpace(PreRelease);
        /// <summary>
        /// Indicates if the versions has a build specification
        /// </summary>
        public bool HasBuild => Build > -1;

        /// <summary>
        /// Raw specification this object represents
        /// </summary>
        protected string m_spec = string.Empty;

        #endregion // Version Spec



        #region Construction

        /// <summary>
        /// Used for deserialization. Every part stays unset and m_spec stays empty until Read fills
        /// them.
        /// </summary>
        [DataConstructor]
        protected PackageVersionSpec() { }

        /// <summary>
        /// Creates a version specification for a major version release
        /// </summary>
        /// <param name="major"></param>
        public PackageVersionSpec(int major)
        {
            // Negative arguments leave the part at -1 rather than storing the negative value.
            Major = major >= 0 ? major : Major;
            ValidateVersion();

            // m_spec always holds the normalized form, and that is what ToString returns.
            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification for a minor version release
        /// </summary>
        /// <param name="major"></param>
        /// <param name="minor"></param>
        public PackageVersionSpec(int major, int minor)
        {
            Major = major >= 0 ? major : Major;
            Minor = minor >= 0 ? minor : Minor;
            ValidateVersion();

            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification for a major and minor version pre-release
        /// </summary>
        /// <param name="major"></param>
        /// <param name="minor"></param>
        /// <param name="prerelease"></param>
        public PackageVersionSpec(int major, int minor, string prerelease)
        {
            Major = major >= 0 ? major : Major;
            Minor = minor >= 0 ? minor : Minor;
            PreRelease = prerelease;
            ValidateVersion();

            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification for a patch
        /// </summary>
        /// <param name="major"></param>
        /// <param name="minor"></param>
        /// <param name="patch"></param>
        public PackageVersionSpec(int major, int minor, int patch)
        {
            Major = major >= 0 ? major : Major;
            Minor = minor >= 0 ? minor : Minor;
            Patch = patch >= 0 ? patch : Patch;
            ValidateVersion();

            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification for a patch pre-release
        /// </summary>
        /// <param name="major"></param>
        /// <param name="minor"></param>
        /// <param name="patch"></param>
        /// <param name="prerelease"></param>
        public PackageVersionSpec(int major, int minor, int patch, string prerelease)
        {
            Major = major >= 0 ? major : Major;
            Minor = minor >= 0 ? minor : Minor;
            // Keeps PreRelease non-null, because CompareTo and Matches call methods on it.
            PreRelease = prerelease ?? string.Empty;
            Patch = patch >= 0 ? patch : Patch;
            ValidateVersion();

            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification for a patch pre-release with a build specification
        /// </summary>
        /// <param name="major"></param>
        /// <param name="minor"></param>
        /// <param name="patch"></param>
        /// <param name="prerelease"></param>
        /// <param name="build"></param>
        public PackageVersionSpec(int major, int minor, int patch, string? prerelease, int build)
        {
            Major = major >= 0 ? major : Major;
            Minor = minor >= 0 ? minor : Minor;
            PreRelease = prerelease ?? string.Empty;
            Patch = patch >= 0 ? patch : Patch;
            Build = build >= 0 ? build : Build;
            ValidateVersion();

            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification for a patch with a build specification
        /// </summary>
        /// <param name="major"></param>
        /// <param name="minor"></param>
        /// <param name="patch"></param>
        /// <param name="build"></param>
        public PackageVersionSpec(int major, int minor, int patch, int build)
        {
            Major = major >= 0 ? major : Major;
            Minor = minor >= 0 ? minor : Minor;
            Patch = patch >= 0 ? patch : Patch;
            Build = build >= 0 ? build : Build;
            ValidateVersion();

            m_spec = this.ToVersionSpecString();
        }

        /// <summary>
        /// Creates a version specification from a string
        /// </summary>
        /// <param name="spec"></param>
        public PackageVersionSpec(string? spec)
        {
            // A null spec is treated as empty and is rejected on the next line.
            spec = spec?.Trim() ?? string.Empty;
            if (string.IsNullOrEmpty(spec)) { throw new ArgumentException("Package version can not be empty"); }
            // Rejects inputs such as ".1.2" and "1.2.".
            if (spec.StartsWith(".") || spec.EndsWith(".")) { throw new ArgumentException("Package version can not start or end with '.'"); }

            // "1.2.3-beta+7" parses to 1, 2, 3, "beta", 7. "1.2.*" leaves Patch at -1.
            if (TryParseSpec(spec, out var major, out var minor, out var patch, out var prerelease, out var build) == false)
            {
                throw new ArgumentException($"Bad package version specification format \"{spec}\"");
            }

            Major = major;
            Minor = minor;
            Patch = patch;
            PreRelease = prerelease;
            Build = build;

            // Checked after parsing because the parser accepts gaps. "1.*.3" parses but fails
            // here.
            ValidateVersion();

            // Normalizes the text, so "1.2" is stored and shown as "1.2.*".
            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification from a version
        /// </summary>
        /// <param name="version"></param>
        public PackageVersionSpec(Version version)
        {
            // System.Version uses -1 for an unset Build or Revision. Version.Build maps to Patch
            // and Revision to Build, so new Version(1,2,3) gives "1.2.3+*".
            Major = version.Major > -1 ? version.Major : Major;
            Minor = version.Minor > -1 ? version.Minor : Minor;
            Patch = version.Build > -1 ? version.Build : Patch;
            Build = version.Revision > -1 ? version.Revision : Build;
            ValidateVersion();

            m_spec = this.ToVersionSpecString();
        }
        /// <summary>
        /// Creates a version specification from another one
        /// </summary>
        /// <param name="versionSpec"></param>
        public PackageVersionSpec(PackageVersionSpec versionSpec)
        {
            // Copies the fields as they are, without validating again or re-normalizing m_spec.
            m_spec = versionSpec.m_spec;

            Major = versionSpec.Major;
            Minor = versionSpec.Minor;
            Patch = versionSpec.Patch;
            PreRelease = versionSpec.PreRelease;
            Build = versionSpec.Build;
        }

        #endregion //Construction

        #region Formatting

        /// <summary>
        /// Returns a <see cref="Version"/> representation
        /// </summary>
        /// <returns></returns>
        public virtual Version ToVersion()
        {
            // Unset parts become 0, so "*" gives 1.0 and "1.*" gives 1.0. A build is kept only
            // when a patch exists.
            var major = Major == -1 ? 0 : Major;
            var minor = Minor == -1 ? 0 : Minor;

            if (Patch >= 0)
            {
                if (Build >= 0) { return new Version(major, minor, Patch, Build); }
                else { return new Version(major, minor, Patch); }
            }
            else { return new Version(major, minor); }
        }

        /// <summary>
        /// Generates a VersionSpec string
        /// </summary>
        /// <remarks>
        /// Use "1", "1.2", "1.2.3", "1.2.3-*[+(*|{int})]", "1.2.3-somerelease[+(*|{int})]",
        /// dependent on whether or not a prerelease and/or build are given.
        /// </remarks>
        public virtual string ToVersionSpecString()
        {
            return ToVersionSpecString(Major, Minor, Patch, PreRelease, Build);
        }
        /// <summary>
        /// Generates a Version string
        /// </summary>
        /// <remarks>
        /// Use "1", "1.2", "1.2.3" dependent on whether or not full specification are given.
        /// </remarks>
        public virtual string ToVersionString()
        {
            return ToVersionString(Major, Minor, Patch, PreRelease, Build);
        }

        /// <summary>
        /// Try parse version specification
        /// </summary>
        /// <param name="spec"></param>
        /// <param name="major"></param>
        /// <param name="minor"></param>
        /// <param name="patch"></param>
        /// <param name="prerelease"></param>
        /// <param name="build"></param>
        /// <returns></returns>
        protected static bool TryParseSpec(string spec, out int major, out int minor, out int patch, out string prerelease, out int build)
        {
            // "*" returns true with every part unset.
            major = -1; minor = -1; patch = -1; prerelease = string.Empty; build = -1;
            if (spec == "*") { return true; }

            var allmatches = s_versionFinder.Match(spec);
            if (allmatches.Success)
            {
                if (allmatches.TryGetGroupValue("major", out var strmajor) &&
                    !string.IsNullOrEmpty(strmajor) &&
                    strmajor != "*")
                {
                    // int.TryParse fails on digits beyond the int range, which makes the whole
                    // parse fail.
                    if (int.TryParse(strmajor, out var ma)) { major = ma; }
                    else { return false; }
                }

                if (allmatches.TryGetGroupValue("minor", out var strminor) &&
                    !string.IsNullOrEmpty(strminor) &&
                    strminor != "*")
                {
                    if (int.TryParse(strminor, out var mi)) { minor = mi; }
                    else { return false; }
                }

                if (allmatches.TryGetGroupValue("patch", out var strpatch) &&
                    !string.IsNullOrEmpty(strpatch) &&
                    strpatch != "*")
                {
                    if (int.TryParse(strpatch, out var pa)) { patch = pa; }
                    else { return false; }
                }

                if (allmatches.TryGetGroupValue("release", out var strrelease))
                {
                    // A "*" release is kept as "*", the wildcard that CompareTo and
                    // ValidateVersion check for.
                    prerelease = strrelease.TrimStart('-', ' ').TrimEnd('-', ' ');
                }
                // A "*" build leaves Build at -1.
                if (allmatches.TryGetGroupValue("build", out var strbuild) &&
                   !string.IsNullOrEmpty(strbuild) &&
                   strbuild != "*")
                {
                    if (int.TryParse(strbuild, out var bu)) { build = bu; }
                    else { return false; }
                }

                return true;
            }

            return false;
        }

        #endregion

        #region Validation

        protected void ValidateVersion()
        {
            var hasrelease = !string.IsNullOrEmpty(PreRelease);

            // A concrete build under a wildcard prerelease is rejected, for example "1.2.3-*+4".
            if (Build > -1 & hasrelease && PreRelease == "*")
            {
                throw new ArgumentException("Build can not be more specific than PreRelease", nameof(Build));
            }
            // A build needs Patch, Minor and Major all set.
            if (Build > -1 && Patch == -1)
            {
                throw new ArgumentException("Build can not be more specific than Patch", nameof(Build));
            }
            if (Build > -1 && Minor == -1)
            {
                throw new ArgumentException("Build can not be more specific than Minor", nameof(Build));
            }
            if (Build > -1 && Major == -1)
            {
                throw new ArgumentException("Build can not be more specific than Major", nameof(Build));
            }

            // A prerelease needs Major and Minor but not Patch, so "1.2-rc" is valid.
            if (hasrelease)
            {
                if (Minor == -1)
                {
                    throw new ArgumentException("PreRelease can not be more specific than Minor", nameof(PreRelease));
                }
                if (Major == -1)
                {
                    throw new ArgumentException("PreRelease can not be more specific than Major", nameof(PreRelease));
                }
            }

            if (Patch > -1 && Minor == -1)
            {
                throw new ArgumentException("Patch can not be more specific than Minor", nameof(Patch));
            }
            if (Patch > -1 && Major == -1)
            {
                throw new ArgumentException("Patch can not be more specific than Major", nameof(Patch));
            }

            if (Minor > -1 && Major == -1)
            {
                throw new ArgumentException("Minor can not be more specific than Major", nameof(Minor));
            }
        }

        #endregion //Validation

        #region Comparison

        public static bool operator !=(PackageVersionSpec? left, PackageVersionSpec? right)
        {
            return !(left == right);
        }

        /// <summary>
        /// Equality goes through CompareTo on the fields, not the text. "1.2.3-*" therefore equals
        /// "1.2.3" because "*" counts as no prerelease.
        /// </summary>
        public static bool operator ==(PackageVersionSpec? left, PackageVersionSpec? right)
        {
            if (left is null) { return right is null; }
            return left.CompareTo(right) == 0;
        }

        /// <summary>
        /// A null operand sorts below every instance, and null equals null.
        /// </summary>
        public static bool operator >=(PackageVersionSpec? left, PackageVersionSpec? right)
        {
            if (right is null) { return true; }
            if (left is null) { return false; }
            return left.CompareTo(right) >= 0;
        }

        public static bool operator <=(PackageVersionSpec? left, PackageVersionSpec? right)
        {
            if (left is null) { return true; }
            return left.CompareTo(right) <= 0;
        }

        public static bool operator >(PackageVersionSpec? left, PackageVersionSpec? right)
        {
            if (right is null) { return left != null; }
            if (left is null) { return false; }
            return left.CompareTo(right) > 0;
        }

        public static bool operator <(PackageVersionSpec? left, PackageVersionSpec? right)
        {
            if (left is null) { return right != null; }
            return left.CompareTo(right) < 0;
        }

        /// <summary>
        /// Indicates if a version matches the specification
        /// </summary>
        /// <param name="version"></param>
        /// <param name="compareRule"></param>
        /// <returns></returns>
        public virtual bool Matches(PackageVersionSpec version, PackageSpec.VersionCompareRule compareRule)
        {
            // A null candidate never satisfies any rule.
            if (version is null) { return false; }

            switch (compareRule)
            {
                case PackageSpec.VersionCompareRule.Exact:
                    // Parts left unset in this spec match anything, so "1.2.*" matches
                    // 1.2.5-beta+3.
                    var matchingmajor = Major <= -1 || version.Major == Major;
                    var matchingminor = Minor <= -1 || version.Minor == Minor;
                    var matchingpatch = Patch <= -1 || version.Patch == Patch;
                    var matchingprerelease = string.IsNullOrWhiteSpace(PreRelease) || (PreRelease == "*" && version.HasPreRelease) || version.PreRelease.Equals(PreRelease, StringComparison.InvariantCultureIgnoreCase);
                    var matchingbuild = Build <= -1 || version.Build == Build;

                    return matchingmajor && matchingminor && matchingpatch && matchingprerelease && matchingbuild;
                case PackageSpec.VersionCompareRule.NewerThanOrEqual:
                case PackageSpec.VersionCompareRule.NewerThan:
                    // Parts are compared from Major down, and the first part that differs decides.
                    // An unset candidate part counts as older than a set one. Against "1.2.*", the
                    // version 1.2.0 is therefore newer.
                    if (TryIsNewerThan(version.Major, Major, out var yes)){ return yes; }
                    if (TryIsNewerThan(version.Minor, Minor, out yes)) { return yes; }
                    if (TryIsNewerThan(version.Patch, Patch, out yes)) { return yes; }
                    if (TryIsNewerThan(version.PreRelease, PreRelease, out yes)) { return yes; }
                    if (TryIsNewerThan(version.Build, Build, out yes)) { return yes; }
                    // Reached only when every part ties, so only the OrEqual rule accepts it.
                    return compareRule == PackageSpec.VersionCompareRule.NewerThanOrEqual;
                case PackageSpec.VersionCompareRule.OlderThanOrEqual:
                case PackageSpec.VersionCompareRule.OlderThan:
                    if (TryIsOlderThan(version.Major, Major, out yes)) { return yes; }
                    if (TryIsOlderThan(version.Minor, Minor, out yes)) { return yes; }
                    if (TryIsOlderThan(version.Patch, Patch, out yes)) { return yes; }
                    if (TryIsOlderThan(version.PreRelease, PreRelease, out yes)) { return yes; }
                    if (TryIsOlderThan(version.Build, Build, out yes)) { return yes; }
                    return compareRule == PackageSpec.VersionCompareRule.OlderThanOrEqual;
            }

            // Any other rule value accepts every version.
            return true;
        }

        /// <summary>
        /// Compares to another version
        /// </summary>
        public virtual int CompareTo(PackageVersionSpec? other)
        {
            // Null sorts lower, consistent with the operators.
            if (other is null) { return 1; }

            // Unset parts are -1 and sort before 0, so "1.*" sorts before "1.0.*".
            var res = Major.CompareTo(other.Major);
            if (res != 0) { return res; }

            res = Minor.CompareTo(other.Minor);
            if (res != 0) { return res; }

            res = Patch.CompareTo(other.Patch);
            if (res != 0) { return res; }

            // "*" is treated as no prerelease. string.CompareTo is culture-sensitive and puts the
            // empty string first, so "1.2.3" sorts before "1.2.3-beta".
            var current = PreRelease == "*" ? string.Empty : PreRelease;
            var prerelease = other.PreRelease == "*" ? string.Empty : other.PreRelease;
            res = current.CompareTo(prerelease);
            if (res != 0) { return res; }

            res = Build.CompareTo(other.Build);
            if (res != 0) { return res; }

            return 0;
        }

        /// <summary>
        /// Compares to another version
        /// </summary>
        public virtual int CompareTo(object? obj)
        {
            // Objects of any other type become null and compare as greater.
            return CompareTo(obj as PackageVersionSpec);
        }

        /// <summary>
        /// Verifies if two versions are equal
        /// </summary>
        public virtual bool Equals(PackageVersionSpec? other)
        {
            // Field equality, so specs that differ only in m_spec text are equal.
            return CompareTo(other) == 0;
        }

        /// <summary>
        /// Verifies if two versions are equal
        /// </summary>
        public override bool Equals(object? obj)
        {
            if (obj == null) { return false; }
            if (ReferenceEquals(this, obj)) { return true; }

            return Equals(obj as PackageVersionSpec);
        }

        /// <summary>
        /// Standard hash code override
        /// </summary>
        public override int GetHashCode()
        {
            // Only Major is hashed. This is consistent with Equals, because equal specs always
            // share Major.
            return Major.GetHashCode();
        }

        /// <summary>
        /// Represents the object as a string
        /// </summary>
        public override string ToString()
        {
            // Holds the normalized text, or the raw text when the spec was loaded by Read.
            return m_spec ?? string.Empty;
        }


        protected static bool TryIsNewerThan(int otherversion, int version, out bool result)
        {
            result = false;
            // Unset against set decides at once. Equal values, including both unset, return false
            // so the caller moves on to the next part.
            if (otherversion <= -1 && version > -1) { result = false; return true; }
            if (otherversion > -1 && version <= -1) { result = true; return true; }
            if (otherversion < version) { result = false; return true; }
            if (otherversion > version) { result = true; return true; }
            return false;
        }
        protected static bool TryIsNewerThan(string otherprerelease, string prerelease, out bool result)
        {
            result = false;
            string current = otherprerelease;
            string preversion = prerelease;

            // Here "*" is compared as a literal string, unlike in CompareTo, and the empty string
            // sorts before any other.
            var res = current.CompareTo(preversion);
            if (res < 0) { result = false; return true; }
            if (res > 0) { result = true; return true; }

            return false;
        }

        protected static bool TryIsOlderThan(int otherversion, int version, out bool result)
        {
            result = false;
            // The mirror of TryIsNewerThan: an unset candidate part counts as older than a set
            // part in the spec.
            if (otherversion <= -1 && version > -1) { result = true; return true; }
            if (otherversion > -1 && version <= -1) { result = false; return true; }
            if (otherversion < version) { result = true; return true; }
            if (otherversion > version) { result = false; return true; }
            return false;
        }
        protected static bool TryIsOlderThan(string otherprerelease, string prerelease, out bool result)
        {
            result = false;
            string current = otherprerelease;
            string preversion = prerelease;

            var res = current.CompareTo(preversion);
            if (res < 0) { result = true; return true; }
            if (res > 0) { result = false; return true; }
            return false;
        }

        #endregion //Comparison

        #region IO

        /// <summary>
        /// Reads the object from the archive
        /// </summary>
        /// <param name="reader"></param>
        public virtual void Read(IReader reader)
        {
            // m_spec takes the raw archive text before parsing, so after a format or validation
            // exception it still holds the rejected text.
            using var strreader = reader.ToPrimitive<string>();
            // If nothing is read, the object keeps its current state.
            if (strreader.TryRead(out var data))
            {
                m_spec = data;
                if (TryParseSpec(data, out var major, out var minor, out var patch, out var prerelease, out var build) == false)
                {
                    throw new ArgumentException($"Bad package version specification format \"{data}\"");
                }

                Major = major;
                Minor = minor;
                Patch = patch;
                PreRelease = prerelease;
                Build = build;
                ValidateVersion();
            }
        }
        /// <summary>
        /// Writes the object to the archive
        /// </summary>
        /// <param name="writer"></param>
        public virtual void Write(IWriter writer)
        {
            // A blank spec, such as Any, writes nothing at all.
            if (string.IsNullOrWhiteSpace(m_spec)) { return; }

            using var strwriter = writer.ToPrimitive<string>();
            strwriter.Write(m_spec);
        }

        #endregion // IO
    }
}
