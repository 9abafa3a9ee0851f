using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents a target framework kind and version.
    /// </summary>
    public class TargetFramework : IComparable<TargetFramework>, IEquatable<TargetFramework>
    {
        /// <summary>
        /// Patch defaults to -1, meaning no patch part; the version string then has only major and
        /// minor.
        /// </summary>
        public static TargetFramework NETCore(int major, int minor, int patch = -1) => new TargetFramework(Kinds.NETCore, major, minor, patch);
        public static TargetFramework NETFramework(int major, int minor) => new TargetFramework(Kinds.NETFramework, major, minor);
        public static TargetFramework NETStandard(int major, int minor) => new TargetFramework(Kinds.NETStandard, major, minor);


        /// <summary>
        /// A negative Patch is left out, so (4, 8) gives "4.8" and (8, 0, 1) gives "8.0.1".
        /// </summary>
        public static string GetVersionString(TargetFramework framework) => framework.Patch >= 0
            ? $"{framework.Major}.{framework.Minor}.{framework.Patch}"
            : $"{framework.Major}.{framework.Minor}";

        /// <summary>
        /// For .NET Framework 4.8 this gives ".NETFramework,Version=4.8", the form used in a
        /// TargetFramework attribute.
        /// </summary>
        public static string GetTargetFrameworkAttributeString(TargetFramework framework) => GetName(framework.Kind) + ",Version=" + GetVersionString(framework);

        /// <summary>
        /// For .NET Core only the major version is kept, so (8, 1) gives "net8.0"; unknown kinds
        /// are treated as .NET Core.
        /// </summary>
        public static string GetMoniker(TargetFramework framework) => framework.Kind switch
        {
            Kinds.NETStandard => $"netstandard{framework.Major}.{framework.Minor}",
            Kinds.NETFramework => $"net{framework.Major}.{framework.Minor}",
            Kinds.NETCore => $"net{framework.Major}.0",
            _ => $"net{framework.Major}.0",
        };
        /// <summary>
        /// These short names differ from the EnumValueName texts for NETFramework ("netfx" versus
        /// "netframework").
        /// </summary>
        public static string GetMoniker(Kinds kind) => kind switch
        {
            Kinds.NETStandard => "netstandard",
            Kinds.NETFramework => "netfx",
            Kinds.NETCore => "netcore",
            _ => "netcore",
        };

        /// <summary>
        /// Gets the kind of framework.
        /// </summary>
        public enum Kinds
        {
            /// <summary>
            /// The enum order sets the sort order in CompareTo: NETCore comes before NETFramework,
            /// which comes before NETStandard.
            /// </summary>
            [EnumValueName("netcore")]
            NETCore,
            [EnumValueName("netframework")]
            NETFramework,
            [EnumValueName("netstandard")]
            NETStandard,
            /// <summary>
            /// Stands for every framework, as in references that apply to all targets.
            /// </summary>
            [EnumValueName("any")]
            Any,
        }

        public static TargetFramework LatestNETFramework { get; } = NETFramework(4, 8);
        public static TargetFramework LatestNETStandard { get; } = NETStandard(2, 0);

        /// <summary>
        /// Gets the kind of framework.
        /// </summary>
        public Kinds Kind { get; }

        /// <summary>
        /// The major version of the framework.
        /// </summary>
        public int Major { get; }

        /// <summary>
        /// The minor version of the framework.
        /// </summary>
        public int Minor { get; }

        /// <summary>
        /// The patch version of the framework.
        /// </summary>
        public int Patch { get; }

        /// <summary>
        /// Patch is not checked, so any negative value acts as "no patch".
        /// </summary>
        private TargetFramework(Kinds kind, int major, int minor, int patch = -1)
        {
            if (major < 0) throw new ArgumentException($"major can not be less than 0");
            if (minor < 0) throw new ArgumentException($"minor can not be less than 0");

            Kind = kind;
            Major = major;
            Minor = minor;
            Patch = patch;
        }

        /// <summary>
        /// Creates a new <see cref="TargetFramework"/> with the same <see cref="Kinds"/> as this instance, but with a different version.
        /// </summary>
        /// <param name="major">Major version of the framework.</param>
        /// <param name="minor">Minor version of the framework.</param>
        /// <returns>A new <see cref="TargetFramework"/> based on this instance, but with a different version.</returns>
        public TargetFramework WithVersion(int major, int minor) => new TargetFramework(Kind, major, minor);

        /// <summary>
        /// Gets the string representation of the version.
        /// </summary>
        /// <returns>String representation of the version.</returns>
        public string GetVersionString() => GetVersionString(this);

        /// <summary>
        /// Gets the string representation of the target framework attribute.
        /// </summary>
        /// <returns>String representation of the target framework attribute.</returns>
        public string GetTargetFrameworkAttributeString() => GetTargetFrameworkAttributeString(this);

        /// <summary>
        /// Gets the name of the target framework moniker (TFM).
        /// </summary>
        /// <returns>The name of the target framework moniker (TFM).</returns>
        public string GetMoniker() => GetMoniker(this);

        /// <summary>
        /// Gets the kind of naming used for this target framework.
        /// </summary>
        /// <returns>Naming kind of the target framework.</returns>
        public string GetName() => GetName(this);

        public static string GetName(TargetFramework framework) => GetName(framework.Kind);

        public static string GetName(Kinds kind) => kind switch
        {
            Kinds.NETStandard => ".NETStandard",
            Kinds.NETFramework => ".NETFramework",
            Kinds.NETCore => ".NETCoreApp",
            _ => ".NETCoreApp",
        };

        #region equality / ordering
        /// <summary>
        /// Built on ==, which treats two nulls as equal and a single null as unequal.
        /// </summary>
        public static bool operator !=(TargetFramework left, TargetFramework right) => !(left == right);

        public static bool operator ==(TargetFramework left, TargetFramework right)
        {
            if (left is null) return right is null;
            return left.Equals(right);
        }

        /// <summary>
        /// A null is ordered below any instance: null &gt; x is false and x &gt; null is true.
        /// </summary>
        public static bool operator >(TargetFramework left, TargetFramework right)
        {
            if (left is null) return false;
            if (right is null) return left != null;
            return left.CompareTo(right) > 0;
        }
        public static bool operator <(TargetFramework left, TargetFramework right)
        {
            if (right is null) return false;
            if (left is null) return right != null;
            return left.CompareTo(right) < 0;
        }
        /// <summary>
        /// Two nulls count as equal, so null &gt;= null and null &lt;= null are true.
        /// </summary>
        public static bool operator >=(TargetFramework left, TargetFramework right)
        {
            if (left is null) return right is null;
            if (right is null) return true;
            return left.CompareTo(right) >= 0;
        }
        public static bool operator <=(TargetFramework left, TargetFramework right)
        {
            if (right is null) return left is null;
            if (left is null) return true;
            return left.CompareTo(right) <= 0;
        }

        /// <summary>
        /// Compares kind first, then major, minor and patch, so every .NET Core version sorts below
        /// every .NET Framework version. A missing patch (-1) sorts below patch 0, so 8.0 is less
        /// than 8.0.0 and they are not equal.
        /// </summary>
        public int CompareTo(TargetFramework other)
        {
            if (other is null) return 1;
            int delta;
            if ((delta = Kind.CompareTo(other.Kind)) != 0) return delta;
            if ((delta = Major.CompareTo(other.Major)) != 0) return delta;
            if ((delta = Minor.CompareTo(other.Minor)) != 0) return delta;
            if ((delta = Patch.CompareTo(other.Patch)) != 0) return delta;
            return 0;
        }
        public int CompareTo(object obj) => CompareTo(obj as TargetFramework);

        public virtual bool Equals(TargetFramework other)
        {
            if (other is null) return false;
            return CompareTo(other) == 0;
        }

        public override bool Equals(object obj) => Equals(obj as TargetFramework);

        /// <summary>
        /// Hashes only the kind, so all versions of one kind share a hash; this still agrees with
        /// Equals, which needs the same kind.
        /// </summary>
        public override int GetHashCode() => Kind.GetHashCode();
        #endregion


        /// <summary>
        /// For example ".NETCoreApp, v8.0".
        /// </summary>
        public override string ToString() => $"{this.GetName()}, v{this.GetVersionString()}";
    }
}
