/*
 * Holds four tri-state switches that say which diagnostic severities a request reports, where null
 * means unset. The operators work per field: | and + let set right values override the left, &
 * keeps only the values both sides agree on, and - clears the values the right side repeats. Read
 * and Write carry only the set switches under fixed keys, so unset ones stay null after a round
 * trip.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{

    /// <summary>
    /// Represents options
    /// that can be supplied to a
    /// code diagnoses generation request.
    /// </summary>
    /// <remarks>
    /// For the best performance every
    /// DiagnoseOptions instance should be
    /// a combination of <see langword="const"/>
    /// options instances.
    /// </remarks>
    public struct DiagnoseOptions : IEquatable<DiagnoseOptions>, ISerializable
    {
        /// <summary>
        /// Gets an empty <see cref="DiagnoseOptions"/>.
        /// </summary>
        public static DiagnoseOptions Empty { get; }

        /// <summary>
        /// Whether errors are reported.
        /// </summary>
        public bool? Errors { get; set; }

        /// <summary>
        /// Whether warnings are reported.
        /// </summary>
        public bool? Warnings { get; set; }

        /// <summary>
        /// Whether infos are reported.
        /// </summary>
        public bool? Infos { get; set; }

        /// <summary>
        /// Whether hints are reported.
        /// </summary>
        public bool? Hints { get; set; }

        /// <summary>
        /// Constructs a copy of the specified <paramref name="options"/>.
        /// </summary>
        /// <param name="options">Options to copy.</param>
        public DiagnoseOptions(DiagnoseOptions options)
        {
            // Copies each switch unchanged, so null switches remain unset in the copy.
            Errors = options.Errors;
            Warnings = options.Warnings;
            Infos = options.Infos;
            Hints = options.Hints;
        }

        public static bool operator==(DiagnoseOptions l, DiagnoseOptions r)
        {
            // Both operators go through Equals, where null and false count as different values.
            return l.Equals(r);
        }

        public static bool operator!=(DiagnoseOptions l, DiagnoseOptions r)
        {
            return !l.Equals(r);
        }

        public static DiagnoseOptions operator+(DiagnoseOptions l, DiagnoseOptions r)
        {
            // Plus merges exactly like |.
            return l | r;
        }

        public static DiagnoseOptions operator-(DiagnoseOptions l, DiagnoseOptions r)
        {
            // Begins all-null and keeps a left switch only where the right one differs. Example:
            // Errors true minus true gives null, Warnings true minus false gives true, and Infos
            // null minus false gives null.
            DiagnoseOptions e = default;
            e.Errors = r.Errors == l.Errors ? e.Errors : l.Errors;
            e.Warnings = r.Warnings == l.Warnings ? e.Warnings : l.Warnings;
            e.Infos = r.Infos == l.Infos ? e.Infos : l.Infos;
            e.Hints = r.Hints == l.Hints ? e.Hints : l.Hints;
            return e;
        }

        public static DiagnoseOptions operator&(DiagnoseOptions l, DiagnoseOptions r)
        {
            // A switch survives only when both sides hold the same value. Example: Hints false and
            // false gives false, while false and null gives null.
            DiagnoseOptions e = default;
            e.Errors = r.Errors == l.Errors ? l.Errors : e.Errors;
            e.Warnings = r.Warnings == l.Warnings ? l.Warnings : e.Warnings;
            e.Infos = r.Infos == l.Infos ? l.Infos : e.Infos;
            e.Hints = r.Hints == l.Hints ? l.Hints : e.Hints;
            return e;
        }

        public static DiagnoseOptions operator|(DiagnoseOptions l, DiagnoseOptions r)
        {
            DiagnoseOptions e = default;
            // The ?? picks the right switch when set and the left one otherwise. Example: right
            // Hints null with left Hints false gives false, and right Errors true overrides left
            // Errors false.
            e.Errors = r.Errors ?? l.Errors;
            e.Warnings = r.Warnings ?? l.Warnings;
            e.Infos = r.Infos ?? l.Infos;
            e.Hints = r.Hints ?? l.Hints;
            return e;
        }

        public static DiagnoseOptions operator^(DiagnoseOptions l, DiagnoseOptions r)
        {
            // Builds the result with an object initializer using the same right-over-left rule as
            // |.
            return new DiagnoseOptions
            {
                Errors = r.Errors ?? l.Errors,
                Warnings = r.Warnings ?? l.Warnings,
                Infos = r.Infos ?? l.Infos,
                Hints = r.Hints ?? l.Hints
            };
        }

        [SuppressMessage("Style", "IDE0180:Use tuple to swap values", Justification = "This code is faster.")]
        public readonly bool Equals(DiagnoseOptions other)
        {
            // Each nullable switch must match exactly, so both null or both holding the same bool.
            return Errors == other.Errors && Warnings == other.Warnings && Infos == other.Infos && Hints == other.Hints;
        }

        public override readonly bool Equals(object? obj)
        {
            return obj is DiagnoseOptions e && Equals(e);
        }

        public override readonly int GetHashCode()
        {
            return base.GetHashCode();
        }

        public void Read(IReader reader)
        {
            // A switch is assigned only when its key is found, so missing keys leave the existing
            // value in place. The keys must match the ones Write emits.
            if (reader.TryReadBoolean("errors", out bool errors))
            {
                Errors = errors;
            }

            if (reader.TryReadBoolean("warnings", out bool warnings))
            {
                Warnings = warnings;
            }

            if (reader.TryReadBoolean("infos", out bool infos))
            {
                Infos = infos;
            }

            if (reader.TryReadBoolean("hints", out bool hints))
            {
                Hints = hints;
            }
        }

        public readonly void Write(IWriter writer)
        {

            // Null switches are skipped entirely, so they read back as unset instead of false.
            if (Errors != null)
            {
                writer.WriteBoolean("errors", Errors.Value);
            }

            if (Warnings != null)
            {
                writer.WriteBoolean("warnings", Warnings.Value);
            }

            if (Infos != null)
            {
                writer.WriteBoolean("infos", Infos.Value);
            }

            if (Hints != null)
            {
                writer.WriteBoolean("hints", Hints.Value);
            }
        }
    }
}
