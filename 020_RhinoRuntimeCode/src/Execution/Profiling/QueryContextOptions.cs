using System;
using Rhino.Runtime.Code.Execution.Profiling.Controls;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Profiling
{
    /// <summary>
    /// Defines algorithm measure options.
    /// </summary>
    public struct QueryContextOptions : IEquatable<QueryContextOptions>
    {
        /// <summary>
        /// Gets the default filter options.
        /// </summary>
        public static QueryContextOptions Default { get; } = new QueryContextOptions();

        /// <summary>
        /// Initializes a new instance of the <see cref="QueryContextOptions"/> struct with nothing.
        /// </summary>
        public QueryContextOptions(QueryContextOptions options)
        {

        }

        /// <summary>
        /// Equality operator.
        /// </summary>
        public static bool operator ==(QueryContextOptions l, QueryContextOptions r)
        {
            return l.Equals(r);
        }

        /// <summary>
        /// Inequality operator.
        /// </summary>
        public static bool operator !=(QueryContextOptions l, QueryContextOptions r)
        {
            return !l.Equals(r);
        }

        /// <summary>
        /// Includes flags from another and refines boolean flags.
        /// </summary>
        public static QueryContextOptions operator +(QueryContextOptions l, QueryContextOptions r)
        {
            return l | r;
        }

        /// <summary>
        /// Excludes flags from another and refines set flags.
        /// </summary>
        public static QueryContextOptions operator -(QueryContextOptions l, QueryContextOptions r)
        {
            // With no fields, this operator always returns the default value.
            return default;
        }

        /// <summary>
        /// Intersects flags with another and resolves option conflicts.
        /// </summary>
        public static QueryContextOptions operator &(QueryContextOptions l, QueryContextOptions r)
        {
            // Always returns the default value.
            return default;
        }

        /// <summary>
        /// Unifies flags with another and resolves option conflicts.
        /// </summary>
        public static QueryContextOptions operator |(QueryContextOptions l, QueryContextOptions r)
        {
            // Always returns the default value, so + does the same.
            return default;
        }

        /// <inheritdoc/>
        public bool Equals(QueryContextOptions other)
        {
            // Every instance hashes to 17, so any two options compare equal.
            return GetHashCode() == other.GetHashCode();
        }

        /// <inheritdoc/>
        public override bool Equals(object obj)
        {
            if (obj is QueryContextOptions other)
            {
                return Equals(other);
            }
            return false;
        }

        /// <inheritdoc/>
        public override int GetHashCode()
        {
            return 17;
        }

        /// <inheritdoc/>
        public void Read(IReader reader)
        {
        }

        /// <inheritdoc/>
        public void Write(IWriter writer)
        {
        }
    }
}
