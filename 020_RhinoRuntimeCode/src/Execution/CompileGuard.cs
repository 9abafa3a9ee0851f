using System;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Represents an identifier for a compile guard and optional value if the compile guard was configured as such.
    /// </summary>
    public sealed class CompileGuard : IEquatable<CompileGuard>
    {
        /// <summary>
        /// A user-defined value associated with the <see cref="Identifier"/> of a <see cref="CompileGuard"/>.
        /// It is up to the user to interpret this value after configure the <see cref="Identifier"/> with a particular scripting language.
        /// </summary>
        public object Value { get; }

        /// <summary>
        /// Identifies the identifier for a compile guard.
        /// </summary>
        public string Identifier { get; }

        /// <summary>
        /// Creates a new compile guard with a given identifier and a value of <c>true</c>.
        /// </summary>
        /// <param name="identifier">The identifier for the compile guard, example: 'my_guard'.</param>
        public CompileGuard(string identifier) : this(identifier, true)
        {
        }

        /// <summary>
        /// Creates a new compile guard with a given identifier and user-defined value.
        /// </summary>
        /// <param name="identifier">The identifier for the compile guard, example: 'my_guard'.</param>
        /// <param name="value">The user-defined value for the this compile guard.</param>
        public CompileGuard(string identifier, object value)
        {
            // Null or empty input throws ArgumentNullException. The whitespace check runs second,
            // so only non-empty whitespace input gets ArgumentException.
            if (string.IsNullOrEmpty(identifier))
            {
                throw new ArgumentNullException(nameof(identifier));
            }

            if (string.IsNullOrWhiteSpace(identifier))
            {
                throw new ArgumentException("Identifier can not be empty or whitespace", nameof(identifier));
            }

            // A null value is rejected. The single-argument constructor always supplies true.
            if (value is null)
            {
                throw new ArgumentNullException(nameof(value));
            }

            Identifier = identifier;
            Value = value;
        }

        public bool Equals(CompileGuard? other)
        {
            if (other is null) return false;

            // Identity is the identifier alone, compared case-sensitively, and Value is ignored.
            // Two guards with the same identifier but different values are equal, and a set keeps
            // whichever was added first.
            return Identifier.Equals(other.Identifier);
        }

        public override bool Equals(object? obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            return Equals(obj as CompileGuard);
        }

        public override int GetHashCode()
        {
            return Identifier.GetHashCode();
        }
    }
}
