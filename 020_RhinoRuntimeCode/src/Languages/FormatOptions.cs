/*
 * Holds five optional formatting settings, a tab size and four flags, where null means the setting
 * is left unset. The operators combine settings per field: | and + let set right values override
 * the left, & keeps only values both sides share, and - clears values the right side repeats. Read
 * and Write move only the set values through the serialization interfaces under fixed keys,
 * several of which differ from the property names.
 */
using System;
using Rhino.Runtime.Code.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Languages
{

    /// <summary>
    /// defines options that can be applied
    /// to a formatting request.
    /// </summary>
    /// <remarks>
    /// For the best performance every
    /// FormatOptions instance should be
    /// a combination of <see langword="const"/>
    /// options instances.
    /// </remarks>
    public struct FormatOptions : IEquatable<FormatOptions>, ISerializable
    {
        /// <summary>
        /// Gets an empty <see cref="FormatOptions"/>.
        /// </summary>
        public static FormatOptions Empty { get; }

        /// <summary>
        /// Size of a tab in spaces.
        /// </summary>
        public int? TabSize { get; set; }

        /// <summary>
        /// Whether indentation uses spaces instead of tabs.
        /// </summary>
        public bool? IndentWithSpaces { get; set; }

        /// <summary>
        /// Whether a final newline is inserted.
        /// </summary>
        public bool? InsertFinalNewline { get; set; }

        /// <summary>
        /// Whether final newlines are trimmed.
        /// </summary>
        public bool? TrimFinalNewline { get; set; }

        /// <summary>
        /// Whether trailing white space is trimmed.
        /// </summary>
        public bool? TrimTrailingWhiteSpace { get; set; }

        /// <summary>
        /// Constructs a copy of the specified <paramref name="options"/>.
        /// </summary>
        /// <param name="options">Options to copy.</param>
        public FormatOptions(FormatOptions options)
        {
            // Each nullable setting is copied unchanged; the order of assignment has no effect
            // since the fields are independent.
            TabSize = options.TabSize;
            IndentWithSpaces = options.IndentWithSpaces;
            TrimTrailingWhiteSpace = options.TrimTrailingWhiteSpace;
            InsertFinalNewline = options.InsertFinalNewline;
            TrimFinalNewline = options.TrimFinalNewline;
        }

        public static bool operator==(FormatOptions l, FormatOptions r)
        {
            // Both equality operators use Equals, so a null setting never equals a set one, even
            // false or zero.
            return l.Equals(r);
        }

        public static bool operator!=(FormatOptions l, FormatOptions r)
        {
            return !l.Equals(r);
        }

        public static FormatOptions operator+(FormatOptions l, FormatOptions r)
        {
            // Plus merges exactly like |.
            return l | r;
        }

        public static FormatOptions operator-(FormatOptions l, FormatOptions r)
        {
            FormatOptions e = default;
            // Starts all-null and keeps a left value only where the right value differs. Example:
            // TabSize 4 minus 2 gives 4, 4 minus 4 gives null, and null minus 2 gives null.
            e.TabSize = r.TabSize == l.TabSize ? e.TabSize : l.TabSize;
            e.IndentWithSpaces = r.IndentWithSpaces == l.IndentWithSpaces ? e.IndentWithSpaces : l.IndentWithSpaces;
            e.InsertFinalNewline = r.InsertFinalNewline == l.InsertFinalNewline ? e.InsertFinalNewline : l.InsertFinalNewline;
            e.TrimFinalNewline = r.TrimFinalNewline == l.TrimFinalNewline ? e.TrimFinalNewline : l.TrimFinalNewline;
            e.TrimTrailingWhiteSpace = r.TrimTrailingWhiteSpace == l.TrimTrailingWhiteSpace ? e.TrimTrailingWhiteSpace : l.TrimTrailingWhiteSpace;
            return e;
        }

        public static FormatOptions operator&(FormatOptions l, FormatOptions r)
        {
            FormatOptions e = default;
            // A value survives only when both sides hold the same one. Example: TabSize 4 and 4
            // gives 4, 4 and 2 gives null, and IndentWithSpaces true and null gives null.
            e.TabSize = r.TabSize == l.TabSize ? l.TabSize : e.TabSize;
            e.IndentWithSpaces = r.IndentWithSpaces == l.IndentWithSpaces ? l.IndentWithSpaces : e.IndentWithSpaces;
            e.InsertFinalNewline = r.InsertFinalNewline == l.InsertFinalNewline ? l.InsertFinalNewline : e.InsertFinalNewline;
            e.TrimFinalNewline = r.TrimFinalNewline == l.TrimFinalNewline ? l.TrimFinalNewline : e.TrimFinalNewline;
            e.TrimTrailingWhiteSpace = r.TrimTrailingWhiteSpace == l.TrimTrailingWhiteSpace ? l.TrimTrailingWhiteSpace : e.TrimTrailingWhiteSpace;
            return e;
        }

        public static FormatOptions operator|(FormatOptions l, FormatOptions r)
        {
            FormatOptions e = default;
            // The ?? takes the right value when it is set, otherwise the left. Example: left
            // TabSize 4 with right TabSize null gives 4, and with right TabSize 2 gives 2.
            e.TabSize = r.TabSize ?? l.TabSize;
            e.IndentWithSpaces = r.IndentWithSpaces ?? l.IndentWithSpaces;
            e.InsertFinalNewline = r.InsertFinalNewline ?? l.InsertFinalNewline;
            e.TrimFinalNewline = r.TrimFinalNewline ?? l.TrimFinalNewline;
            e.TrimTrailingWhiteSpace = r.TrimTrailingWhiteSpace ?? l.TrimTrailingWhiteSpace;
            return e;
        }

        public static FormatOptions operator^(FormatOptions l, FormatOptions r)
        {
            // Builds the result with an object initializer using the same right-over-left rule as
            // |.
            return new FormatOptions
            {
                TabSize = r.TabSize ?? l.TabSize,
                IndentWithSpaces = r.IndentWithSpaces ?? l.IndentWithSpaces,
                InsertFinalNewline = r.InsertFinalNewline ?? l.InsertFinalNewline,
                TrimFinalNewline = r.TrimFinalNewline ?? l.TrimFinalNewline,
                TrimTrailingWhiteSpace = r.TrimTrailingWhiteSpace ?? l.TrimTrailingWhiteSpace
            };
        }

        [SuppressMessage("Style", "IDE0180:Use tuple to swap values", Justification = "This code is faster.")]
        public readonly bool Equals(FormatOptions other)
        {
            // Each setting uses nullable comparison, so it matches only when both are null or both
            // hold the same value.
            return TabSize == other.TabSize && IndentWithSpaces == other.IndentWithSpaces && TrimTrailingWhiteSpace == other.TrimTrailingWhiteSpace && InsertFinalNewline == other.InsertFinalNewline && TrimFinalNewline == other.TrimFinalNewline;
        }

        public override readonly bool Equals(object? obj)
        {
            // A boxed value of any other type, or null, gives false.
            return obj is FormatOptions e && Equals(e);
        }

        public override readonly int GetHashCode()
        {
            return base.GetHashCode();
        }

        public void Read(IReader reader)
        {
            // A setting is assigned only when its key is found, so missing keys keep the current
            // value. Three keys differ from the property names (indentSpaces, trimFinalNewlines,
            // trimTrailingSpaces) and must stay matched with Write.
            if (reader.TryReadInt32("tabSize", out int tabSize))
            {
                TabSize = tabSize;
            }

            if (reader.TryReadBoolean("indentSpaces", out bool indentSpaces))
            {
                IndentWithSpaces = indentSpaces;
            }

            if (reader.TryReadBoolean("insertFinalNewline", out bool insertFinalNewline))
            {
                InsertFinalNewline = insertFinalNewline;
            }

            if (reader.TryReadBoolean("trimFinalNewlines", out bool trimFinalNewlines))
            {
                TrimFinalNewline = trimFinalNewlines;
            }

            if (reader.TryReadBoolean("trimTrailingSpaces", out bool trimTrailingSpaces))
            {
                TrimTrailingWhiteSpace = trimTrailingSpaces;
            }
        }

        public readonly void Write(IWriter writer)
        {

            // Only set values are written, so a null setting is absent from the output and reads
            // back as unset rather than zero or false.
            if (TabSize != null)
            {
                writer.WriteInt32("tabSize", TabSize.Value);
            }

            if (IndentWithSpaces != null)
            {
                writer.WriteBoolean("indentSpaces", IndentWithSpaces.Value);
            }

            if (InsertFinalNewline != null)
            {
                writer.WriteBoolean("insertFinalNewline", InsertFinalNewline.Value);
            }

            if (TrimFinalNewline != null)
            {
                writer.WriteBoolean("trimFinalNewlines", TrimFinalNewline.Value);
            }

            if (TrimTrailingWhiteSpace != null)
            {
                writer.WriteBoolean("trimTrailingSpaces", TrimTrailingWhiteSpace.Value);
            }
        }

    }
}
