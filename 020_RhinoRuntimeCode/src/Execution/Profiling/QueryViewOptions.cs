using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Enum of options that each query can handle to enhance its view experience.
  /// </summary>
  public struct QueryViewOptions : IEquatable<QueryViewOptions>
  {
    /// <summary>
    /// This is the zero value of the struct and the starting options of every QueryViewContext.
    /// </summary>
    public static QueryViewOptions Default { get; }

    /// <inheritdoc />
    public QueryViewOptions(QueryViewOptions options)
    {}

    /// <summary>
    /// Check if the option sets are equal.
    /// </summary>
    /// <param name="l">First option set.</param>
    /// <param name="r">Second option set.</param>
    /// <returns>True if they are equal, otherwise false.</returns>
    public static bool operator ==(QueryViewOptions l, QueryViewOptions r)
    {
      // Both operators route through Equals, so == and != never disagree.
      return l.Equals(r);
    }

    /// <summary>
    /// Check if the option sets are not equal.
    /// </summary>
    /// <param name="l">First option set.</param>
    /// <param name="r">Second option set.</param>
    /// <returns>True if they are not equal, otherwise false.</returns>
    public static bool operator !=(QueryViewOptions l, QueryViewOptions r)
    {
      return !l.Equals(r);
    }

    /// <summary>
    /// Combine the options (or).
    /// </summary>
    /// <param name="l">First option set.</param>
    /// <param name="r">Second option set.</param>
    /// <returns>New combine option set.</returns>
    public static QueryViewOptions operator +(QueryViewOptions l, QueryViewOptions r)
    {
      // Addition is defined as the | operator, so the two stay in step whenever | changes.
      return l | r;
    }

    /// <summary>
    /// Remove an option (subtract).
    /// </summary>
    /// <param name="l">First option set.</param>
    /// <param name="r">Second option set.</param>
    /// <returns>New option set.</returns>
    public static QueryViewOptions operator -(QueryViewOptions l, QueryViewOptions r)
    {
      return new QueryViewOptions();
    }

    /// <summary>
    /// Find the intersection of the option sets.
    /// </summary>
    /// <param name="l">First option set.</param>
    /// <param name="r">Second option set.</param>
    /// <returns>New option set.</returns>
    public static QueryViewOptions operator &(QueryViewOptions l, QueryViewOptions r)
    {
      return new QueryViewOptions();
    }

    /// <summary>
    /// Combine the option sets (or).
    /// </summary>
    /// <param name="l">First option set.</param>
    /// <param name="r">Second option set.</param>
    /// <returns>New option set.</returns>
    public static QueryViewOptions operator |(QueryViewOptions l, QueryViewOptions r)
    {
      return new QueryViewOptions();
    }

    /// <inheritdoc />
    public bool Equals(QueryViewOptions other)
    {
      return GetHashCode() == other.GetHashCode();
    }

    /// <inheritdoc />
    public override bool Equals(object obj)
    {
      // A boxed value of any other type never compares equal.
      return obj is QueryViewOptions other && Equals(other);
    }

    /// <inheritdoc />
    public override int GetHashCode()
    {
      return 17;
    }

    public void Read(IReader reader)
    {
    }

    public void Write(IWriter writer)
    {
    }
  }
}
