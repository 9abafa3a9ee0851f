/*
 * Describes a named parameter with an optional value type that defaults to ParamType.Any. Specs
 * compare by both name and type.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    public class ParamSpec : IEquatable<ParamSpec>
    {
        public string Name { get; protected set; } = string.Empty;
        public ParamType ValueType { get; protected set; } = ParamType.Any;

        #region Ctor

        public ParamSpec(string name)
        {
            // Null and empty names are both rejected, and both throw ArgumentNullException.
            if (string.IsNullOrEmpty(name))
                throw new ArgumentNullException(nameof(name));
            Name = name;
        }

        public ParamSpec(string name, Type type) : this(name)
        {
            // Wraps the CLR type in a ParamType; the next overload stores a ready ParamType as
            // given.
            ValueType = new ParamType(type);
        }

        public ParamSpec(string name, ParamType type) : this(name)
        {
            ValueType = type;
        }

        #endregion

        #region Equality

        public static bool operator !=(ParamSpec left, ParamSpec right) => !(left == right);

        public static bool operator ==(ParamSpec left, ParamSpec right)
        {
            if (left is null)
                return right is null;

            return left.Equals(right);
        }

        public virtual bool Equals(ParamSpec other)
        {
            if (other is null)
                return false;

            return Name == other.Name && ValueType.Equals(other.ValueType);
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;

            return Equals(obj as ParamSpec);
        }

        /// <summary>
        /// Hashes the name alone. Specs equal under Equals share their name and so share this hash,
        /// while specs differing only in type collide.
        /// </summary>
        public override int GetHashCode() => Name.GetHashCode();

        #endregion
    }
}
