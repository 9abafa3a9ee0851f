using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{

    /// <summary>
    /// Represents options
    /// that can be supplied to a
    /// code hover information request.
    /// </summary>
    /// <remarks>
    /// For the best performance every
    /// HoverOptions instance should be
    /// a combination of <see langword="const"/>
    /// options instances.
    /// </remarks>
    public struct HoverOptions : IEquatable<HoverOptions>, ISerializable
    {
        /// <summary>
        /// Gets an empty <see cref="HoverOptions"/>.
        /// </summary>
        public static HoverOptions Empty { get; }

        /// <summary>
        /// Constructs a copy of the specified <paramref name="options"/>.
        /// </summary>
        /// <param name="options">Options to copy.</param>
        public HoverOptions(HoverOptions options)
        {
        }

        public static bool operator==(HoverOptions l, HoverOptions r)
        {
            return l.Equals(r);
        }

        public static bool operator!=(HoverOptions l, HoverOptions r)
        {
            return !l.Equals(r);
        }

        /// <summary>
        /// The struct holds no options; +, -, &amp;, | and ^ all return default, and Read and Write
        /// handle no keys.
        /// </summary>
        public static HoverOptions operator+(HoverOptions l, HoverOptions r)
        {
            return l | r;
        }

        public static HoverOptions operator-(HoverOptions l, HoverOptions r)
        {
            // With no fields, default is the only value an instance can have.
            return default;
        }

        public static HoverOptions operator&(HoverOptions l, HoverOptions r)
        {
            return default;
        }

        public static HoverOptions operator|(HoverOptions l, HoverOptions r)
        {
            return default;
        }

        public static HoverOptions operator^(HoverOptions l, HoverOptions r)
        {
            return default;
        }

        public readonly bool Equals(HoverOptions other)
        {
            // Equality is decided by comparing GetHashCode results.
            return GetHashCode() == other.GetHashCode();
        }

        public override bool Equals(object? obj)
        {
            return obj is HoverOptions e && Equals(e);
        }

        public override readonly int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// No keys are read, so deserializing leaves the instance as it was.
        /// </summary>
        public readonly void Read(IReader reader)
        {
        }

        /// <summary>
        /// Nothing is written, so a serialized instance carries no keys.
        /// </summary>
        public readonly void Write(IWriter writer)
        {
        }
    }
}
