/*
 * Holds four tri-state flags for a completion request, where null means the flag is unset rather
 * than false. The operators combine flag sets field by field: | and + lay the right set over the
 * left, & keeps only the flags both sides agree on, and - drops the flags the right set repeats.
 * Read and Write exchange only the set flags under fixed string keys, so unset flags come back as
 * null after a round trip.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Rhino.Runtime.Code.Serialization;
namespace Rhino.Runtime.Code.Languages
{

    /// <summary>
    /// Represents options
    /// that can be supplied to a
    /// code completion request.
    /// </summary>
    /// <remarks>
    /// For the best performance every
    /// CompleteOptions instance should be
    /// a combination of <see langword="const"/>
    /// options instances.
    /// </remarks>
    public struct CompleteOptions : IEquatable<CompleteOptions>, ISerializable
    {
        /// <summary>
        /// Gets an empty <see cref="CompleteOptions"/>.
        /// </summary>
        public static CompleteOptions Empty { get; }

        /// <summary>
        /// Whether word based completions are included.
        /// </summary>
        public bool? WordBased { get; set; }

        /// <summary>
        /// Whether nested completions are included.
        /// </summary>
        public bool? Nested { get; set; }

        /// <summary>
        /// Whether snippets are included.
        /// </summary>
        public bool? Snippets { get; set; }

        /// <summary>
        /// Whether completions are requested before typing.
        /// </summary>
        public bool? BeforeTyping { get; set; }

        /// <summary>
        /// Constructs a copy of the specified <paramref name="options"/>.
        /// </summary>
        /// <param name="options">Options to copy.</param>
        public CompleteOptions(CompleteOptions options)
        {
            // Each nullable flag is copied as is, so unset flags stay null in the copy.
            WordBased = options.WordBased;
            Nested = options.Nested;
            Snippets = options.Snippets;
            BeforeTyping = options.BeforeTyping;
        }

        public static bool operator==(CompleteOptions l, CompleteOptions r)
        {
            // Both equality operators defer to Equals, so two null flags match while null and
            // false do not.
            return l.Equals(r);
        }

        public static bool operator!=(CompleteOptions l, CompleteOptions r)
        {
            return !l.Equals(r);
        }

        public static CompleteOptions operator+(CompleteOptions l, CompleteOptions r)
        {
            // Plus is the same merge as |, with the right operand's set values winning.
            return l | r;
        }

        public static CompleteOptions operator-(CompleteOptions l, CompleteOptions r)
        {
            // Starts from all-null and keeps a left flag only where the right one differs from it;
            // matching flags, two nulls included, stay null. Example: true minus true gives null,
            // true minus false gives true, and null minus true gives null.
            CompleteOptions e = default;
            e.WordBased = r.WordBased == l.WordBased ? e.WordBased : l.WordBased;
            e.Nested = r.Nested == l.Nested ? e.Nested : l.Nested;
            e.Snippets = r.Snippets == l.Snippets ? e.Snippets : l.Snippets;
            e.BeforeTyping = r.BeforeTyping == l.BeforeTyping ? e.BeforeTyping : l.BeforeTyping;
            return e;
        }

        public static CompleteOptions operator&(CompleteOptions l, CompleteOptions r)
        {
            // Keeps the left flag only where both sides hold the same value. Example: true and
            // true gives true, while true and false, or true and null, gives null.
            CompleteOptions e = default;
            e.WordBased = r.WordBased == l.WordBased ? l.WordBased : e.WordBased;
            e.Nested = r.Nested == l.Nested ? l.Nested : e.Nested;
            e.Snippets = r.Snippets == l.Snippets ? l.Snippets : e.Snippets;
            e.BeforeTyping = r.BeforeTyping == l.BeforeTyping ? l.BeforeTyping : e.BeforeTyping;
            return e;
        }

        public static CompleteOptions operator|(CompleteOptions l, CompleteOptions r)
        {
            CompleteOptions e = default;
            // Each flag takes the right value when it is set and otherwise falls back to the left
            // one. Example: left true with right null gives true, and left true with right false
            // gives false.
            e.WordBased = r.WordBased.HasValue ? r.WordBased : l.WordBased;
            e.Nested = r.Nested.HasValue ? r.Nested : l.Nested;
            e.Snippets = r.Snippets.HasValue ? r.Snippets : l.Snippets;
            e.BeforeTyping = r.BeforeTyping.HasValue ? r.BeforeTyping : l.BeforeTyping;
            return e;
        }

        public static CompleteOptions operator^(CompleteOptions l, CompleteOptions r)
        {
            CompleteOptions e = default;
            // Applies the same right-over-left rule per flag as |.
            e.WordBased = r.WordBased.HasValue ? r.WordBased : l.WordBased;
            e.Nested = r.Nested.HasValue ? r.Nested : l.Nested;
            e.Snippets = r.Snippets.HasValue ? r.Snippets : l.Snippets;
            e.BeforeTyping = r.BeforeTyping.HasValue ? r.BeforeTyping : l.BeforeTyping;
            return e;
        }

        [SuppressMessage("Style", "IDE0180:Use tuple to swap values", Justification = "This code is faster.")]
        public readonly bool Equals(CompleteOptions other)
        {
            // Each flag uses nullable comparison, which is equal only when both are null or both
            // hold the same bool.
            return WordBased == other.WordBased && Nested == other.Nested && Snippets == other.Snippets && BeforeTyping == other.BeforeTyping;
        }

        public override readonly bool Equals(object? obj)
        {
            return obj is CompleteOptions e && Equals(e);
        }

        public override readonly int GetHashCode()
        {
            return base.GetHashCode();
        }

        public void Read(IReader reader)
        {

            // A key is applied only if the reader finds it, so absent keys keep the current value
            // and reading into a populated instance lays the stored flags over it. These keys must
            // stay identical to the ones Write uses.
            if (reader.TryReadBoolean("wordBased", out bool wordBased))
            {
                WordBased = wordBased;
            }

            if (reader.TryReadBoolean("nested", out bool nested))
            {
                Nested = nested;
            }

            if (reader.TryReadBoolean("snippets", out bool snippets))
            {
                Snippets = snippets;
            }

            if (reader.TryReadBoolean("beforeTyping", out bool beforeTyping))
            {
                BeforeTyping = beforeTyping;
            }
        }

        public readonly void Write(IWriter writer)
        {

            // Only set flags are written, so a null flag is simply absent and reads back as unset,
            // not false.
            if (WordBased != null)
            {
                writer.WriteBoolean("wordBased", WordBased.Value);
            }

            if (Nested != null)
            {
                writer.WriteBoolean("nested", Nested.Value);
            }

            if (Snippets != null)
            {
                writer.WriteBoolean("snippets", Snippets.Value);
            }

            if (BeforeTyping != null)
            {
                writer.WriteBoolean("beforeTyping", BeforeTyping.Value);
            }
        }
    }
}
