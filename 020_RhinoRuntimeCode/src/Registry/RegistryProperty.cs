using System;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// A base type for <see cref="RegistrySpec"/> and related types
    /// </summary>
    /// <typeparam name="TPart"></typeparam>
    public abstract class RegistryProperty<TPart>
        : IEquatable<RegistryProperty<TPart>>
        , IComparable<RegistryProperty<TPart>>
        , IComparable
        where TPart : IEquatable<TPart>, IComparable<TPart>
    {
        /// <summary>
        /// Character that defines the Any filter for a property
        /// </summary>
        public const Char CHAR_WILDCARD = '*';

        /// <summary>
        /// Character that is used to splits a taxon into its parts
        /// </summary>
        public const Char CHAR_SEPARATOR = '.';

        /// <summary>
        /// String that defines the Any filter for a property
        /// </summary>
        protected const string STR_WILDCARD = "*";

        /// <summary>
        /// Internal count of spec parts
        /// </summary>
        protected readonly uint m_partCount;

        /// <summary>
        /// Value that defines wildcard per part
        /// </summary>
        protected readonly TPart m_partAny;

        /// <summary>
        /// Internal spec parts
        /// </summary>
        protected readonly TPart[] m_parts;

        /// <summary>
        /// Gets the full identifier of spec
        /// </summary>
        public abstract String Id { get; }

        /// <summary>
        /// Gets normalized version of <see cref="RegistryProperty{TPart}.Id"/>
        /// </summary>
        public abstract String NormalizedId { get; }

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="partCount"><see cref="RegistryProperty{TPart}.m_partCount"/></param>
        /// <param name="any"><see cref="RegistryProperty{TPart}.m_partAny"/></param>
        protected RegistryProperty(uint partCount, TPart any)
        {
            // Every part starts as the wildcard, so a property built without parts matches
            // anything.
            m_partCount = partCount;
            m_partAny = any;
            m_parts = new TPart[m_partCount];
            for (int i = 0; i < m_partCount; i++)
            {
                m_parts[i] = m_partAny;
            }
        }

        /// <summary>
        /// Typed constructor
        /// </summary>
        /// <param name="partCount"><see cref="RegistryProperty{TPart}.m_partCount"/></param>
        /// <param name="any"><see cref="RegistryProperty{TPart}.m_partAny"/></param>
        /// <param name="parts"><see cref="RegistryProperty{TPart}.m_parts"/></param>
        protected RegistryProperty(uint partCount, TPart any, params TPart[] parts)
        {
            m_partCount = partCount;
            m_partAny = any;
            m_parts = new TPart[m_partCount];
            // Missing trailing parts become the wildcard and parts beyond partCount are dropped.
            // For example, partCount 3 with {"a"} gives {"a","*","*"}. parts itself must not be
            // null.
            for (int i = 0; i < m_partCount; i++)
            {
                if (i < parts.Length)
                {
                    m_parts[i] = parts[i];
                }
                else
                {
                    m_parts[i] = m_partAny;
                }
            }
        }

        /// <summary>
        /// Subtype implementation of comparing parts
        /// </summary>
        protected abstract int CompareParts(TPart left, TPart right);

        /// <inheritdoc />
        public static bool operator !=(RegistryProperty<TPart> left, RegistryProperty<TPart> right)
        {
            return !(left == right);
        }

        /// <inheritdoc />
        public static bool operator ==(RegistryProperty<TPart> left, RegistryProperty<TPart> right)
        {
            // This routes to the virtual Equals, so a subtype's equality rules, such as
            // case-insensitive ids, also apply to == and !=.
            if (ReferenceEquals(left, null))
                return ReferenceEquals(right, null);

            return left.Equals(right);
        }

        /// <inheritdoc />
        public static bool operator >(RegistryProperty<TPart> left, RegistryProperty<TPart> right)
        {
            // null sorts below every non-null value, the same rule CompareTo follows when it
            // returns 1 for a null other.
            if (ReferenceEquals(left, null))
                return false;

            if (ReferenceEquals(right, null))
                return left != null;

            return left.CompareTo(right) > 0;
        }

        /// <inheritdoc />
        public static bool operator <(RegistryProperty<TPart> left, RegistryProperty<TPart> right)
        {
            if (ReferenceEquals(right, null))
                return false;

            if (ReferenceEquals(left, null))
                return right != null;

            return left.CompareTo(right) < 0;
        }

        /// <inheritdoc />
        public static bool operator >=(RegistryProperty<TPart> left, RegistryProperty<TPart> right)
        {
            // null >= x holds only when x is also null.
            if (ReferenceEquals(left, null))
                return ReferenceEquals(right, null);

            if (ReferenceEquals(right, null))
                return true;

            return left > right || left == right;
        }

        /// <inheritdoc />
        public static bool operator <=(RegistryProperty<TPart> left, RegistryProperty<TPart> right)
        {
            if (ReferenceEquals(right, null))
                return ReferenceEquals(left, null);

            if (ReferenceEquals(left, null))
                return true;

            return left < right || left == right;
        }

        /// <summary>
        /// Compare this to another <see cref="RegistryProperty{TPart}"/> considering wildcards
        /// </summary>
        /// <param name="other"><see cref="RegistryProperty{TPart}"/> to test against</param>
        /// <returns><c>true</c> if matches, otherwise <c>false</c></returns>
        public virtual bool Matches(RegistryProperty<TPart> other)
        {
            if (ReferenceEquals(other, null))
                return false;

            // Properties with different part counts never match.
            if (m_parts.Length != other.m_parts.Length)
                return false;

            for (int i = 0; i < m_partCount; i++)
            {
                // Matching is one-sided: only this side's wildcards match anything, and a wildcard
                // on the other side matches only a wildcard here. For example, "*.b.c" matches
                // "a.b.c" but "a.b.c" does not match "*.b.c".
                var left = m_parts[i];

                // Check equality with this and other accounting for wildcards
                if (CompareParts(left, m_partAny) != 0 && CompareParts(left, other.m_parts[i]) != 0)
                {
                    return false;
                }
            }

            return true;
        }

        /// <inheritdoc />
        public virtual int CompareTo(RegistryProperty<TPart> other)
        {
            if (ReferenceEquals(other, null))
            {
                return 1;
            }

            // Equal ids return 0 before any part is compared.
            if (Equals(other))
            {
                return 0;
            }

            // Lowest version return it first
            for (int i = 0; i < m_partCount; i++)
            {
                var left = m_parts[i];
                var right = other.m_parts[i];

                // A specific part sorts above a wildcard in the same position whatever its text,
                // so "a.b.c" orders after "*.b.c".
                if (CompareParts(left, m_partAny) != 0 && CompareParts(right, m_partAny) == 0)
                {
                    return 1;
                }

                int result = CompareParts(left, right);
                if (result != 0)
                {
                    return result;
                }
            }

            return 0;
        }

        /// <inheritdoc />
        public virtual int CompareTo(Object obj)
        {
            // An obj that is not a RegistryProperty becomes null here, so this compares as greater
            // and returns 1.
            return this.CompareTo(obj as RegistryProperty<TPart>);
        }

        /// <summary>
        /// Test strictly for equality between two <see cref="RegistryProperty{TPart}"/>
        /// </summary>
        /// <param name="other"><see cref="RegistryProperty{TPart}"/> to test against</param>
        /// <returns><c>true</c> if equal, otherwise <c>false</c></returns>
        public virtual bool Equals(RegistryProperty<TPart> other)
        {
            if (ReferenceEquals(other, null))
                return false;
            // This is a case-sensitive ordinal comparison of the ids; subtypes may override it
            // with looser rules.
            return Id == other.Id;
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

            return this.Equals(obj as RegistryProperty<TPart>);
        }

        /// <inheritdoc />
        public override int GetHashCode() { return Id.GetHashCode(); }

        /// <inheritdoc />
        public override string ToString() { return Id; }
    }
}
