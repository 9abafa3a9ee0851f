using System;
using System.Linq;

using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// A spec identified only by its taxonomy. Equality, hashing, ordering and matching all defer
    /// to Taxon, and serialization stores only its Id under "id".
    /// </summary>
    public abstract class RegistrySpec :
        ISerializable
        , IEquatable<RegistrySpec>
        , IComparable<RegistrySpec>
        , IComparable
    {
        /// <summary>
        /// Taxonomy for this filter
        /// </summary>
        public SpecTaxonomy Taxon { get; protected set; } = SpecTaxonomy.Any;

        /// <summary>
        /// CodeConstructor for serialization
        /// </summary>
        [DataConstructor]
        protected RegistrySpec()
        { }

        /// <inheritdoc />
        public RegistrySpec(SpecTaxonomy taxonomy) : this()
        {
            // The string constructor never passes null here, because its cast turns blank input
            // into Any.
            if (taxonomy == null) throw new ArgumentNullException(nameof(taxonomy));

            Taxon = taxonomy;
        }

        /// <inheritdoc />
        public RegistrySpec(string taxonomy) : this((SpecTaxonomy)taxonomy)
        {
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.operator !="/>
        public static bool operator !=(RegistrySpec left, RegistrySpec right)
        {
            return !(left == right);
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.operator =="/>
        public static bool operator ==(RegistrySpec left, RegistrySpec right)
        {
            if (ReferenceEquals(left, null))
                return ReferenceEquals(right, null);

            return left.Equals(right);
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.operator &gt;"/>
        public static bool operator >(RegistrySpec left, RegistrySpec right)
        {
            if (ReferenceEquals(left, null))
                return false;

            if (ReferenceEquals(right, null))
                return left != null;

            // Ordering uses the taxonomy's CompareTo, so a specific part sorts above a wildcard in
            // the same position.
            return left.Taxon > right.Taxon;
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.operator &lt;"/>
        public static bool operator <(RegistrySpec left, RegistrySpec right)
        {
            if (ReferenceEquals(right, null))
                return false;

            if (ReferenceEquals(left, null))
                return right != null;

            return left.Taxon < right.Taxon;
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.operator &gt;="/>
        public static bool operator >=(RegistrySpec left, RegistrySpec right)
        {
            if (ReferenceEquals(left, null))
                return ReferenceEquals(right, null);

            if (ReferenceEquals(right, null))
                return true;

            return left.Taxon >= right.Taxon;
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.operator &lt;="/>
        public static bool operator <=(RegistrySpec left, RegistrySpec right)
        {
            if (ReferenceEquals(right, null))
                return ReferenceEquals(left, null);

            if (ReferenceEquals(left, null))
                return true;

            return left.Taxon <= right.Taxon;
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.Matches"/>
        public virtual bool Matches(RegistrySpec other)
        {
            if (ReferenceEquals(other, null))
                return false;

            // The receiver's wildcards decide the outcome, so a spec of Any matches every non-null
            // spec.
            return this.Taxon.Matches(other.Taxon);
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.CompareTo(RegistryProperty{TPart})"/>
        public virtual int CompareTo(RegistrySpec other)
        {
            if (ReferenceEquals(other, null))
            {
                return 1;
            }

            return this.Taxon.CompareTo(other.Taxon);
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.CompareTo(object)"/>
        public virtual int CompareTo(object obj)
        {
            return this.CompareTo(obj as RegistrySpec);
        }

        /// <inheritdoc cref="RegistryProperty{TPart}.Equals(RegistryProperty{TPart})"/>
        public virtual bool Equals(RegistrySpec other)
        {
            if (ReferenceEquals(other, null))
                return false;
            // Only Taxon is compared, so two specs with the same taxonomy are equal here whatever
            // else a subtype holds.
            return this.Taxon.Equals(other.Taxon);
        }

        /// <inheritdoc />
        public override bool Equals(Object obj)
        {
            // If parameter is null, return false.
            if (ReferenceEquals(obj, null))
            {
                return false;
            }

            // Optimization for a common success case.
            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            return this.Equals(obj as RegistrySpec);
        }

        /// <inheritdoc />
        public override int GetHashCode() { return Taxon.GetHashCode(); }

        /// <inheritdoc />
        public override string ToString() { return Taxon.Id; }

        /// <summary>
        /// Try to parse a string into a <see cref="SpecTaxonomy"/> if successful taxonomy will be non <c>null</c>
        /// </summary>
        /// <param name="spec">The specification to parse</param>
        /// <param name="taxonomy">The resuting taxonomy</param>
        /// <returns></returns>
        protected static bool TryParse(string spec, out SpecTaxonomy taxonomy)
        {
            return RegistrySpec.SpecTaxonomy.TryParse(spec, out taxonomy);
        }

        /// <inheritdoc />
        public virtual void Read(IReader reader)
        {
            // Blank input restores Any, and a malformed id throws RegistryException from the cast.
            this.Taxon = (SpecTaxonomy)reader.ReadString("id");
        }

        /// <inheritdoc />
        public virtual void Write(IWriter writer)
        {
            // Writes the full developer.implementation.family form, which the cast in Read parses
            // back.
            writer.WriteString("id", this.Taxon.Id);
        }

        /// <summary>
        /// Model taxonomy: developer.implementation.family
        /// </summary>
        public sealed class SpecTaxonomy : RegistryProperty<string>
        {
            /// <summary>
            /// Try to parse a taxonomy
            /// </summary>
            /// <param name="taxon">The taxon</param>
            /// <param name="taxonomy">If the parse succeeds the resulting taxonomy</param>
            /// <returns>Whether the parse succeeded</returns>
            public static bool TryParse(string taxon, out SpecTaxonomy taxonomy)
            {
                // Reports bad input through the return value instead of throwing, and checks
                // wildcard order before constructing. On failure, taxonomy stays null.
                taxonomy = null;
                // parts comes back ordered as developer, implementation, family.
                if (TryGetParts(taxon, out string[] parts, out string _) &&
                    TryCheckParts(STR_WILDCARD, parts[0], parts[1], parts[2], out string _))
                {
                    taxonomy = new SpecTaxonomy(parts[0], parts[1], parts[2]);
                    return true;
                }

                return false;
            }

            /// <inheritdoc />
            public override String Id { get; }

            /// <inheritdoc />
            public override String NormalizedId { get; }

            /// <summary>
            /// Gets the family (last part) of this taxonomy
            /// </summary>
            public String Family => m_parts[0];

            /// <summary>
            /// Gets the implementation (middle part) of this taxonomy
            /// </summary>
            public String Implementation => m_parts[1];

            /// <summary>
            /// Gets the developer (first part) of this taxonomy
            /// </summary>
            public String Developer => m_parts[2];

            /// <summary>
            /// Construct taxonomy specifying any developer/implementation/family
            /// </summary>
            public SpecTaxonomy() : base(3, STR_WILDCARD)
            {
                // Id and NormalizedId are get-only, so each constructor in the chain recomputes
                // them after changing a part; the last constructor to run sets the final values.
                this.Id = this.GetId();
                this.NormalizedId = this.GetNormalizedId();
            }

            /// <summary>
            /// Constructor taxonomy specifying a family name only
            /// </summary>
            /// <param name="family">Family name</param>
            public SpecTaxonomy(string family) : this()
            {
                // The family is checked against an empty previous part, so it may be specific
                // while every other part is still the wildcard.
                if (!TryCheckPart(m_partAny, nameof(Family), family, String.Empty, out string errorMsg))
                {
                    throw new RegistryException(errorMsg);
                }

                // m_parts holds the parts in reverse: [0] is family, [1] is implementation and [2]
                // is developer.
                m_parts[0] = family;
                this.Id = this.GetId();
                this.NormalizedId = this.GetNormalizedId();
            }

            /// <summary>
            /// Constructor taxonomy specifying an implementation/family name only
            /// </summary>
            /// <param name="implementation">Implementation name</param>
            /// <param name="family">Family name</param>
            /// <exception cref="RegistryException"></exception>
            public SpecTaxonomy(string implementation, string family) : this(family)
            {
                // An implementation may be specific only when the family is; implementation "impl"
                // with family "*" throws.
                if (!TryCheckPart(m_partAny, nameof(Implementation), implementation, family, out string errorMsg))
                {
                    throw new RegistryException(errorMsg);
                }

                m_parts[1] = implementation;
                this.Id = this.GetId();
                this.NormalizedId = this.GetNormalizedId();
            }

            /// <summary>
            /// Constructor taxonomy specifying developer/implementation/family
            /// </summary>
            /// <param name="developer">Developer name</param>
            /// <param name="implementation">Implementation name</param>
            /// <param name="family">Family name</param>
            /// <exception cref="RegistryException"></exception>
            public SpecTaxonomy(string developer, string implementation, string family) : this(implementation, family)
            {
                // All three parts are checked again here. A specific developer under a wildcard
                // implementation throws, e.g. ("dev","*","fam").
                if (!TryCheckParts(m_partAny, developer, implementation, family, out string errorMsg))
                {
                    throw new RegistryException(errorMsg);
                }

                m_parts[2] = developer;
                this.Id = this.GetId();
                this.NormalizedId = this.GetNormalizedId();
            }

            /// <summary>
            /// Clones the current taxonomy, but with the family component set to <see cref="Family"/>, with the
            /// remainder of the components of the taxonomy set to wildcard.
            /// </summary>
            /// <returns>A new taxonomy.</returns>
            public SpecTaxonomy OfFamily => new SpecTaxonomy(m_partAny, m_partAny, this.Family);

            /// <summary>
            /// Clones the current taxonomy, but with the family and implementation components
            /// set to <see cref="Family"/> and <see cref="Implementation"/>, respectively, with the
            /// remainder of the components of the taxonomy set to wildcard.
            /// </summary>
            /// <returns>A new taxonomy.</returns>
            public SpecTaxonomy OfFamilyAndImplementation => new SpecTaxonomy(m_partAny, this.Implementation, this.Family);

            /// <inheritdoc />
            protected override int CompareParts(string left, string right)
            {
                // Ignoring case with the invariant culture keeps Matches and CompareTo in line
                // with the case-insensitive Equals.
                return string.Compare(left, right, StringComparison.InvariantCultureIgnoreCase);
            }
            /// <inheritdoc />
            public override bool Equals(RegistryProperty<string> other)
            {
                if (ReferenceEquals(other, null))
                    return false;
                // Overrides the base ordinal comparison, so "Dev.Impl.Fam" equals "dev.impl.fam".
                return this.Id.Equals(other.Id, StringComparison.InvariantCultureIgnoreCase);
            }

            /// <inheritdoc />
            public override int GetHashCode()
            {
                // The hash must ignore case the same way Equals does, or equal taxonomies could
                // fall into different dictionary buckets.
                return StringComparer.InvariantCultureIgnoreCase.GetHashCode(this.Id);
            }

            /// <summary>
            /// Convert a taxonomy to a network friendly <see cref="Uri"/>
            /// </summary>
            public Uri ToUri()
            {
                // The path is built family first and prefixed outward. For example, "dev.impl.fam"
                // gives "dev/impl/fam/" and "*.*.fam" gives "fam/".
                string uri = $"{Family}/";
                if (Implementation != STR_WILDCARD) // Don't use m_partAny because it could not be "*"
                {
                    uri = $"{Implementation}/{uri}";
                    if (Developer != STR_WILDCARD) // Don't use m_partAny because it could not be "*"
                    {
                        uri = $"{Developer}/{uri}";
                    }
                }
                return new Uri(uri, UriKind.Relative);
            }

            public static explicit operator SpecTaxonomy(string taxon)
            {
                // Blank input returns the shared Any instance, not a new object.
                if (string.IsNullOrWhiteSpace(taxon))
                {
                    return Any;
                }

                // TryGetParts checks only the format. The constructor chain then checks wildcard
                // order and throws RegistryException itself, e.g. for "dev.*.fam".
                if (TryGetParts(taxon, out string[] parts, out string errorMsg))
                {
                    return new SpecTaxonomy(parts[0], parts[1], parts[2]);
                }
                throw new RegistryException(errorMsg);
            }

            /// <summary>
            /// Ensure that family, implementation, and developer parts of this
            /// <see cref="SpecTaxonomy"/> are not the any character.
            /// </summary>
            /// <exception cref="Exception"></exception>
            public void EnsureSpecific()
            {
                // These string comparisons are ordinal and case-sensitive. Checks run developer
                // first, so "*.*.fam" reports the developer.
                if (Developer == m_partAny)
                    throw new Exception("Developer must be specific");
                if (Implementation == m_partAny)
                    throw new Exception("Implementation must be specific");
                if (Family == m_partAny)
                    throw new Exception("Family must be specific");
            }

            private string GetId()
            {
                System.Text.StringBuilder builder = new System.Text.StringBuilder();
                int ind = 0;
                // Reversing the stored parts gives developer.implementation.family;
                // {"fam","impl","dev"} becomes "dev.impl.fam".
                foreach (string part in m_parts.Reverse())
                {
                    builder.Append(part);
                    // The separator goes between parts only, never after the last one.
                    if (ind < m_partCount - 1)
                    {
                        builder.Append(CHAR_SEPARATOR);
                    }
                    ind++;
                }

                return builder.ToString();
            }

            private string GetNormalizedId()
            {
                // Every "*." is removed, so leading wildcards drop out. "*.*.fam" becomes "fam",
                // "*.impl.fam" becomes "impl.fam", and "*.*.*" becomes "*".
                return Id.Replace(STR_WILDCARD + CHAR_SEPARATOR, String.Empty);
            }

            /// <summary>
            /// Static singleton that represents any taxon
            /// </summary>
            public static SpecTaxonomy Any { get; } = new SpecTaxonomy();

            /// <summary>
            /// Static initializers run in textual order, so Any above is built before this field is
            /// set. The parameterless constructor, GetId and GetNormalizedId must not use
            /// s_partPattern.
            /// </summary>
            private static readonly System.Text.RegularExpressions.Regex s_partPattern =
                new System.Text.RegularExpressions.Regex(@"\A(?<part>[A-Za-z0-9]+)\z",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            /// <summary>
            /// Check all parts of the taxonomy, parts after a wild card can not be more specific
            /// </summary>
            /// <param name="partAny">Wildcard character ("*")</param>
            /// <param name="developer">Developer taxonomy part</param>
            /// <param name="implementation">Implementation taxonomy part</param>
            /// <param name="family">Family taxonomy part</param>
            /// <param name="errorMsg">The error if check fails</param>
            private static bool TryCheckParts(string partAny, string developer, string implementation, string family,
                out string errorMsg)
            {
                // Family is checked first, then each part is checked against the one to its right
                // in the Id. This means a wildcard may be followed leftward only by wildcards:
                // "*.*.*" and "*.impl.fam" pass, but "dev.*.fam" fails.
                if (!TryCheckPart(partAny, nameof(Family), family, string.Empty, out errorMsg))
                {
                    return false;
                }

                if (!TryCheckPart(partAny, nameof(Implementation), implementation, family, out errorMsg))
                {
                    return false;
                }

                if (!TryCheckPart(partAny, nameof(Developer), developer, implementation, out errorMsg))
                {
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Check taxonomy part
            /// </summary>
            /// <param name="partAny">Wildcard character ("*")</param>
            /// <param name="name">Name of the part referenced in <paramref name="errorMsg"/></param>
            /// <param name="value">The taxonomy part</param>
            /// <param name="previous">The taxonomy part after</param>
            /// <param name="errorMsg">The error if check fails</param>
            private static bool TryCheckPart(string partAny, string name, string value, string previous, out string errorMsg)
            {
                errorMsg = null;
                // Null, empty or whitespace parts are rejected, so an unspecified part must be
                // given as the wildcard.
                if (string.IsNullOrWhiteSpace(value))
                {
                    errorMsg = $"{name} can not be null or empty";
                    return false;
                }

                // The checks in this block apply only to values longer than one character; single
                // characters are handled below.
                if (value.Length > 1)
                {
                    if (value.Contains(partAny))
                    {
                        errorMsg = $"{name} value can not contain '{partAny}'";
                        return false;
                    }

                    if (value.Contains(CHAR_SEPARATOR))
                    {
                        errorMsg =$"{name} value can not contain '{CHAR_SEPARATOR}'";
                        return false;
                    }

                    if (!s_partPattern.IsMatch(value))
                    {
                        errorMsg = $"{name} value must be alphanumeric";
                        return false;
                    }
                }

                // A single character is accepted only when it is the wildcard.
                if (value.Length == 1 && value != partAny)
                {
                    errorMsg = $"{name} can not be a single character";
                    return false;
                }

                // previous is the part to the right in the Id; once it is the wildcard, this part
                // must be too.
                if (previous == partAny && value != partAny)
                {
                    errorMsg = name + " value can not be more stringent than previous filter";
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Test and return an array of taxonomy parts
            /// </summary>
            /// <param name="taxon">The taxon string to analyze</param>
            /// <param name="parts">The resulting parts as array of strings in order</param>
            /// <param name="errorMsg">The error if check fails</param>
            private static bool TryGetParts(string taxon, out string[] parts, out string errorMsg)
            {
                parts = null;
                errorMsg = null;

                if (string.IsNullOrWhiteSpace(taxon))
                {
                    errorMsg = "Null or empty taxon";
                    return false;
                }

                taxon = taxon.Trim();
                // Parts default to the wildcard, so a shorter taxon fills from the right. "fam"
                // gives {"*","*","fam"} and "impl.fam" gives {"*","impl","fam"}.
                parts = new[] { STR_WILDCARD, STR_WILDCARD, STR_WILDCARD };
                // Empty entries are kept, so "a..c" yields an empty part that then fails the
                // pattern test.
                string[] taxonParts = taxon.Split(CHAR_SEPARATOR);
                // More than three segments fail; fewer than three are allowed.
                if (taxonParts.Length > 3)
                {
                    errorMsg = "Taxonomy can only have 3 parts";
                    return false;
                }

                int index = 2;
                foreach (string taxonPart in taxonParts.Reverse())
                {
                    // A lone "*" segment is taken as the wildcard without the pattern test.
                    if (STR_WILDCARD != taxonPart
                        && !s_partPattern.IsMatch(taxonPart))
                    {
                        errorMsg = taxonPart + " value must be alphanumeric";
                        return false;
                    }

                    parts[index] = taxonPart;
                    index--;
                }

                return true;
            }
        }
    }
}
