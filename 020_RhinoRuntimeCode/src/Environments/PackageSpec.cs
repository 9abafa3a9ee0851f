using System;
using System.Text;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>
    /// <see cref="PackageSpec"/> is a specification of existing assembly.
    /// It's actually just a wrapper over <see cref="PackageVersionSpec"/> and Id.
    /// And it has property <see cref="Id"/> that uniquely identifies this
    /// specification. It also has different type of operation that can be performed
    /// to gather extra information.
    /// </summary>
    public class PackageSpec : ISerializable, IEquatable<PackageSpec>, IComparable<PackageSpec>
    {
        /// <summary>
        /// Enumeration contains a list of all supported <see cref="PackageVersion"/>
        /// compare rules which can be used to compare one <see cref="PackageVersion"/>
        /// to another one and figure out if provided version is allowed to be used
        /// instead of target one or not.
        /// </summary>
        public enum VersionCompareRule
        {
            /// <summary>
            /// The declaration order sets the numeric values that CompareTo uses as the last
            /// tie-breaker. Reordering members changes how specs sort and which ones count as
            /// equal.
            /// </summary>
            [EnumValueName("exact")] Exact,
            [EnumValueName("newOrEqual")] NewerThanOrEqual,
            [EnumValueName("new")] NewerThan,
            [EnumValueName("olderOrEqual")] OlderThanOrEqual,
            [EnumValueName("old")] OlderThan
        }

        /// <summary>
        /// Rule used to denote that any version is allowed
        /// </summary>
        protected const string RULE_ANY = "*";
        /// <summary>
        /// Rule used to denote that exact version is only allowed
        /// </summary>
        protected const string RULE_EXACT = "==";
        /// <summary>
        /// Rule used to denote that any version that is equal or newer is allowed
        /// </summary>
        protected const string RULE_NEWER_OR_EQUAL = ">=";
        /// <summary>
        /// Rule used to denote that any version that is equal or older is allowed
        /// </summary>
        protected const string RULE_OLDER_OR_EQUAL = "<=";
        /// <summary>
        /// Rule used to denote that any version that is newer is allowed
        /// </summary>
        protected const string RULE_NEWER = ">";
        /// <summary>
        /// Rule used to denote that any version that is older is allowed
        /// </summary>
        protected const string RULE_OLDER = "<";

        /// <summary>
        /// Any exception thrown while building the spec turns into false with a null result. This
        /// includes a null, empty or whitespace string and any error from the version parser.
        /// </summary>
        public static bool TryParse(string spec, out PackageSpec packageSpec)
        {
            packageSpec = null;

            try
            {
                packageSpec = new PackageSpec(spec);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// A spec with any version prints as the bare id and drops its rule. "pkg" reads back as
        /// Exact with any version, whatever rule it had, so Write does not keep the rule of such a
        /// spec.
        /// </summary>
        public static string ToPackageSpecString(string id, PackageVersionSpec version, VersionCompareRule compareRule)
        {
            if (version == PackageVersionSpec.Any)
            {
                return id;
            }

            var output = new StringBuilder(id);
            output.Append(GetCompareRuleString(compareRule));
            output.Append(version);
            return output.ToString();
        }

        /// <summary>
        /// Same layout as ToPackageSpecString, but the version part comes from ToVersionString
        /// instead of the version's ToString.
        /// </summary>
        public static string ToPackageString(string id, PackageVersionSpec version, VersionCompareRule compareRule)
        {
            if (version == PackageVersionSpec.Any)
            {
                return id;
            }

            var output = new StringBuilder(id);
            output.Append(GetCompareRuleString(compareRule));
            output.Append(version.ToVersionString());
            return output.ToString();
        }

        /// <summary>
        /// Enum values outside the five named ones fall through to defaultRule, or to "==" when
        /// that is null or whitespace.
        /// </summary>
        public static string GetCompareRuleString(VersionCompareRule rule, string defaultRule = null)
        {
            switch (rule)
            {
                case VersionCompareRule.NewerThanOrEqual: return RULE_NEWER_OR_EQUAL;
                case VersionCompareRule.NewerThan: return RULE_NEWER;
                case VersionCompareRule.OlderThanOrEqual: return RULE_OLDER_OR_EQUAL;
                case VersionCompareRule.OlderThan: return RULE_OLDER;
                case VersionCompareRule.Exact: return RULE_EXACT;
            }

            if (string.IsNullOrWhiteSpace(defaultRule))
            {
                return RULE_EXACT;
            }

            return defaultRule;
        }

        /// <summary>
        /// "*" maps to Exact, matching how a bare id parses to Exact with any version. Unmatched
        /// text, including null, gives defaultRule or else Exact.
        /// </summary>
        public static VersionCompareRule GetCompareRule(string rule, VersionCompareRule? defaultRule = null)
        {
            switch (rule)
            {
                case RULE_NEWER_OR_EQUAL: return VersionCompareRule.NewerThanOrEqual;
                case RULE_NEWER: return VersionCompareRule.NewerThan;
                case RULE_OLDER_OR_EQUAL: return VersionCompareRule.OlderThanOrEqual;
                case RULE_OLDER: return VersionCompareRule.OlderThan;
                case RULE_ANY: return VersionCompareRule.Exact;
                case RULE_EXACT: return VersionCompareRule.Exact;
            }

            if (defaultRule.HasValue)
            {
                return defaultRule.Value;
            }

            return VersionCompareRule.Exact;
        }

        /// <summary>
        /// Gets Id of this version specification
        /// </summary>
        public string Id { get; protected set; } = RULE_ANY;

        /// <summary>
        /// Gets version of this version specification
        /// </summary>
        public PackageVersionSpec Version { get; protected set; } = PackageVersionSpec.Any;

        /// <summary>
        /// Gets compare rule used to match different <see cref="PackageVersion"/>
        /// </summary>
        public VersionCompareRule CompareRule { get; protected set; }

        /// <summary>
        /// Gets whether package version of this spec is relevant or not
        /// </summary>
        public bool HasVersion => Version != PackageVersionSpec.Any;

        /// <summary>
        /// Protected constructor that is only used by deserializaiton routines
        /// </summary>
        [DataConstructor]
        protected PackageSpec() { }

        /// <summary>
        /// Creates version specification that will use provided Id and version.
        /// All other parts of specification will have their default values.
        /// </summary>
        /// <param name="id">Id of version specification</param>
        /// <param name="version">Version of version specification</param>
        public PackageSpec(string id, string version)
            : this(id, new PackageVersionSpec(version))
        {
        }

        /// <summary>
        /// Creates version specification that will use provided Id, version and
        /// version compare rule.
        /// </summary>
        /// <param name="id">Id of version specification</param>
        /// <param name="version">Version of version specification</param>
        /// <param name="compareRule">Compare rule used to match different versions against this one</param>
        public PackageSpec(string id, string version, VersionCompareRule compareRule)
            : this(id, new PackageVersionSpec(version), compareRule)
        {
        }

        /// <summary>
        /// Creates version specification that will use provided Id and version.
        /// All other parts of specification will have their default values.
        /// </summary>
        /// <param name="id">Id of version specification</param>
        /// <param name="version">Version of version specification</param>
        public PackageSpec(string id, PackageVersionSpec version)
            : this(id, version, VersionCompareRule.Exact)
        {
        }

        /// <summary>
        /// Creates version specification that will use provided id, version and
        /// version compare rule. All other parts of specification will have their
        /// default values.
        /// </summary>
        /// <param name="id">Id of version specification</param>
        /// <param name="version">Version of version specification</param>
        /// <param name="compareRule">Compare rule used to match different versions against this one</param>
        public PackageSpec(string id, PackageVersionSpec version, VersionCompareRule compareRule)
        {
            // A whitespace-only id is rejected the same way as null, with ArgumentNullException.
            if (string.IsNullOrWhiteSpace(id))
            {
                throw new ArgumentNullException("id");
            }

            // The object cast forces a reference check, so no equality operator defined for
            // PackageVersionSpec is consulted.
            if ((object)version == null)
            {
                throw new ArgumentNullException("version");
            }

            Id = id;
            Version = version;
            CompareRule = compareRule;
        }

        /// <summary>
        /// Creates version specification from provided specification string
        /// </summary>
        /// <param name="spec">Specification string</param>
        public PackageSpec(string spec)
        {
            if (string.IsNullOrWhiteSpace(spec))
            {
                throw new ArgumentException("Package specification can not be empty");
            }

            // These reversed forms have to be rejected here, because the parser would otherwise
            // accept them. "a=>1" has no "==", ">=" or "<=", so it would split on ">" into id "a="
            // and version "1".
            if (spec.Contains("=>") || spec.Contains("=<"))
            {
                throw new ArgumentException("Invalid equality symbol");
            }

            string id;
            VersionCompareRule compareRule;
            PackageVersionSpec version;

            if (!TryParseSpec(spec, out id, out compareRule, out version))
            {
                throw new ArgumentException(string.Format("Bad package specification format \"{0}\"", spec));
            }

            Id = id;
            CompareRule = compareRule;
            Version = version;
        }

        /// <summary>
        /// Makes a copy of provided package specification
        /// </summary>
        /// <param name="spec">Specification to copy</param>
        public PackageSpec(PackageSpec spec)
        {
            // A null argument throws NullReferenceException here rather than an argument
            // exception.
            Id = spec.Id;
            Version = spec.Version;
            CompareRule = spec.CompareRule;
        }

        public virtual string ToPackageSpecString()
        {
            return ToPackageSpecString(Id, Version, CompareRule);
        }

        public virtual string ToPackageString()
        {
            return ToPackageString(Id, Version, CompareRule);
        }

        public virtual bool TryResolvePath(IPathResolver resolver, out PackageSpec resolvedSpec)
        {
            // Version spec class never resolves anything 
            resolvedSpec = null;
            return false;
        }

        public virtual bool TryGetPath(out string path)
        {
            // Version spec class never resolves anything
            path = default;
            return false;
        }

        /// <summary>
        /// Tries to parse provided specification string into separate
        /// tokens: id, compare rule and expected version.
        /// </summary>
        /// <param name="spec">Specification string</param>
        /// <param name="id">Output id</param>
        /// <param name="compareRule">Output compare rule</param>
        /// <param name="version">Output version</param>
        /// <returns>True if parsed successfully, false otherwise</returns>
        protected static bool TryParseSpec(string spec, out string id, out VersionCompareRule compareRule, out PackageVersionSpec version)
        {
            id = null;
            compareRule = default;
            version = null;

            // Two-character rules are tried before ">" and "<" because "a>=1" also contains ">".
            // Splitting it on ">" would give id "a" and version "=1".
            if (spec.Contains(RULE_EXACT) && TryParseSpecSplitByRule(spec, RULE_EXACT, out id, out version))
            {
                compareRule = VersionCompareRule.Exact;
                return true;
            }
            else if (spec.Contains(RULE_NEWER_OR_EQUAL) && TryParseSpecSplitByRule(spec, RULE_NEWER_OR_EQUAL, out id, out version))
            {
                compareRule = VersionCompareRule.NewerThanOrEqual;
                return true;
            }
            else if (spec.Contains(RULE_OLDER_OR_EQUAL) && TryParseSpecSplitByRule(spec, RULE_OLDER_OR_EQUAL, out id, out version))
            {
                compareRule = VersionCompareRule.OlderThanOrEqual;
                return true;
            }
            else if (spec.Contains(RULE_NEWER) && TryParseSpecSplitByRule(spec, RULE_NEWER, out id, out version))
            {
                compareRule = VersionCompareRule.NewerThan;
                return true;
            }
            else if (spec.Contains(RULE_OLDER) && TryParseSpecSplitByRule(spec, RULE_OLDER, out id, out version))
            {
                compareRule = VersionCompareRule.OlderThan;
                return true;
            }
            else if (!string.IsNullOrEmpty(spec) && !spec.Contains(RULE_EXACT) && !spec.Contains(RULE_NEWER) && !spec.Contains(RULE_OLDER))
            {
                id = spec;
                compareRule = VersionCompareRule.Exact;
                version = PackageVersionSpec.Any;
                return true;
            }

            return false;
        }

        protected static bool TryParseSpecSplitByRule(string spec, string rule, out string n, out PackageVersionSpec v)
        {
            n = null;
            v = null;

            // StringSplitOptions.None keeps empty pieces. "a==1==2" gives three parts and is
            // refused, while "==1" gives an empty id.
            var data = spec.Split(new string[] { rule }, StringSplitOptions.None);

            // Abort in case of more than 1 rule is encountered.
            if (data.Length != 2)
            {
                return false;
            }

            var id = data[0] ?? string.Empty;
            var version = data[1] ?? string.Empty;

            // Doesn't check for strict white spaces, back off to regular checks.
            if (id.Contains(" ") || version.Contains(" "))
            {
                return false;
            }

            n = id;
            v = new PackageVersionSpec(version);
            return true;
        }

        public static bool operator !=(PackageSpec left, PackageSpec right)
        {
            return !(left == right);
        }

        public static bool operator ==(PackageSpec left, PackageSpec right)
        {
            // The object casts avoid calling this operator recursively. Two nulls are equal, and a
            // null never equals an instance.
            if ((object)left == null) { return (object)right == null; }
            return left.CompareTo(right) == 0;
        }

        public static bool operator >=(PackageSpec left, PackageSpec right)
        {
            // Null ranks below every instance, so a null right side always gives true.
            if ((object)right == null) { return true; }
            return left.CompareTo(right) >= 0;
        }

        public static bool operator <=(PackageSpec left, PackageSpec right)
        {
            // A null left side always gives true, since null ranks lowest.
            if ((object)left == null) { return true; }
            return left.CompareTo(right) <= 0;
        }

        public static bool operator >(PackageSpec left, PackageSpec right)
        {
            // With a null right side, the result is true exactly when left is not null.
            if ((object)right == null) { return left != null; }
            return left.CompareTo(right) > 0;
        }

        public static bool operator <(PackageSpec left, PackageSpec right)
        {
            // With a null left side, the result is true exactly when right is not null.
            if ((object)left == null) { return right != null; }
            return left.CompareTo(right) < 0;
        }

        /// <summary>
        /// Checks if provided package matches this package version spec.
        /// </summary>
        /// <param name="package">Package to match with this package version spec</param>
        /// <returns>True if matches, false otherwise</returns>
        public virtual bool Matches(IPackage package)
        {
            if (package == null)
            {
                return false;
            }

            // Ids match ignoring case, so "NumPy" satisfies a spec for "numpy", while equality and
            // sorting through CompareTo still treat the two as different.
            return Id.Equals(package.Id, StringComparison.OrdinalIgnoreCase) && Matches(package.Version);
        }

        /// <summary>
        /// Checks if provided package version spec matches this one.
        /// </summary>
        /// <param name="other">Package version spec to match with this package version spec</param>
        /// <returns>True if matches, false otherwise</returns>
        public virtual bool Matches(PackageSpec other)
        {
            if (other == null)
            {
                return false;
            }

            return Id.Equals(other.Id, StringComparison.OrdinalIgnoreCase) && Matches(other.Version);
        }

        /// <summary>
        /// Checks if provided version matches this one
        /// </summary>
        /// <param name="version">Version to match with this one</param>
        /// <returns>True if matches, false otherwise</returns>
        public virtual bool Matches(PackageVersionSpec version)
        {
            if (version == null)
            {
                return false;
            }

            return Version.Matches(version, CompareRule);
        }

        /// <summary>
        /// Compares this <see cref="PackageSpec"/> to provided
        /// one by comparing their ids, versions and compare rules.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public virtual int CompareTo(PackageSpec other)
        {
            if (other == null)
            {
                // A null other ranks below this instance.
                return 1;
            }

            // Ids compare with the culture-sensitive string.CompareTo, case differences included,
            // unlike the ordinal ignore-case check in Matches.
            var diff = Id.CompareTo(other.Id);

            if (diff != 0)
            {
                return diff;
            }

            diff = Version.CompareTo(other.Version);

            if (diff != 0)
            {
                return diff;
            }

            // Enum values compare by their numeric order, which follows the declaration order of
            // VersionCompareRule.
            return CompareRule.CompareTo(other.CompareRule);
        }

        /// <summary>
        /// Checks if this object is equal to the other object,
        /// based on id, version and compare rule.
        /// </summary>
        /// <param name="other">Object to check equality with</param>
        /// <returns>True if equal, false otherwise</returns>
        public virtual bool Equals(PackageSpec other)
        {
            // Equality needs the same id, version and rule. It does not apply the rule the way
            // Matches does.
            return CompareTo(other) == 0;
        }

        /// <summary>
        /// Checks if this object is equal to the other object,
        /// based on id, version and compare rule.
        /// </summary>
        /// <param name="obj">Object to check equality with</param>
        /// <returns>True if equal, false otherwise</returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            // obj is typed object, so this is a plain reference check, not the PackageSpec
            // operator.
            if (this == obj)
            {
                return true;
            }

            // Objects of other types become null, which CompareTo ranks as 1, so they are never
            // equal.
            return Equals(obj as PackageSpec);
        }

        public override int GetHashCode()
        {
            // Only Id is hashed, so specs that differ only by version or rule share a hash code.
            return Id.GetHashCode();
        }

        public override string ToString()
        {
            return this.ToPackageSpecString();
        }

        /// <summary>
        /// When the reader yields no string, the instance keeps its defaults: id "*", any version
        /// and Exact. An empty string fails TryParseSpec and throws.
        /// </summary>
        public virtual void Read(IReader reader)
        {
            using (var str = reader.ToPrimitive<string>())
            {
                if (str.TryRead(out string spec))
                {
                    string id;
                    VersionCompareRule compareRule;
                    PackageVersionSpec version;

                    if (!TryParseSpec(spec, out id, out compareRule, out version))
                    {
                        throw new ArgumentException(string.Format("Bad package specification format \"{0}\"", spec));
                    }

                    Id = id;
                    CompareRule = compareRule;
                    Version = version;
                }
            }
        }

        public virtual void Write(IWriter writer)
        {
            using (var str = writer.ToPrimitive<string>())
            {
                // Stored as spec text, so an any-version spec loses its rule on the way (see
                // ToPackageSpecString).
                str.Write(this.ToPackageSpecString());
            }
        }
    }
}
