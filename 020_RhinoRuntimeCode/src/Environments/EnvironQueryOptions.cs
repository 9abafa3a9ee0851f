using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// Contains options for querying a <see cref="IEnviron"/>.
  /// </summary>
  public struct EnvironQueryOptions : IEquatable<EnvironQueryOptions>, ISerializable
  {
    /// <summary>
    /// Every option is null here, meaning unset; consumers then apply the defaults described below.
    /// </summary>
    public static EnvironQueryOptions Empty { get; } = new EnvironQueryOptions();

    /// <summary>
    /// Sets whether or not the query should include pre-release packages.
    /// The default is false.
    /// </summary>
    public bool? IncludePreRelease { readonly get; set; }

    /// <summary>
    /// Sets whether or not the query should include yanked packages.
    /// The default is false.
    /// </summary>
    public bool? IncludeYanked { readonly get; set; }

    /// <summary>
    /// The maximum number of packages to return per page, if applicable.
    /// The default is null.
    /// </summary>
    public int? Limit { readonly get; set; }

    /// <summary>
    /// Creates a copy of <paramref name="options"/>.
    /// </summary>
    /// <param name="options"></param>
    public EnvironQueryOptions(EnvironQueryOptions options)
    {
      IncludePreRelease = options.IncludePreRelease;
      IncludeYanked = options.IncludeYanked;
      Limit = options.Limit;
    }

    public static bool operator ==(EnvironQueryOptions l, EnvironQueryOptions r) => l.Equals(r);

    public static bool operator !=(EnvironQueryOptions l, EnvironQueryOptions r) => !l.Equals(r);

    /// <summary>
    /// Same as |: a set value on the right overrides the left value.
    /// </summary>
    public static EnvironQueryOptions operator +(EnvironQueryOptions l, EnvironQueryOptions r) => l | r;

    /// <summary>
    /// Keeps a left value only where it differs from the right one. For example, {Limit=5} -
    /// {Limit=5} leaves Limit null, while {Limit=5} - {Limit=3} keeps 5.
    /// </summary>
    public static EnvironQueryOptions operator -(EnvironQueryOptions l, EnvironQueryOptions r)
    {
      return new EnvironQueryOptions
      {
        IncludePreRelease = r.IncludePreRelease == l.IncludePreRelease ? default : l.IncludePreRelease,
        IncludeYanked = r.IncludeYanked == l.IncludeYanked ? default : l.IncludeYanked,
        Limit = r.Limit == l.Limit ? default : l.Limit,
      };
    }

    /// <summary>
    /// Keeps only the values on which both sides agree; every other field becomes null.
    /// </summary>
    public static EnvironQueryOptions operator &(EnvironQueryOptions l, EnvironQueryOptions r)
    {
      return new EnvironQueryOptions
      {
        IncludePreRelease = r.IncludePreRelease == l.IncludePreRelease ? l.IncludePreRelease : default,
        IncludeYanked = r.IncludeYanked == l.IncludeYanked ? l.IncludeYanked : default,
        Limit = r.Limit == l.Limit ? l.Limit : default,
      };
    }

    public static EnvironQueryOptions operator |(EnvironQueryOptions l, EnvironQueryOptions r)
    {
      return new EnvironQueryOptions
      {
        IncludePreRelease = r.IncludePreRelease ?? l.IncludePreRelease,
        IncludeYanked = r.IncludeYanked ?? l.IncludeYanked,
        Limit = r.Limit ?? l.Limit,
      };
    }

    /// <summary>
    /// Gives the same result as |, not an exclusive combination.
    /// </summary>
    public static EnvironQueryOptions operator ^(EnvironQueryOptions l, EnvironQueryOptions r)
    {
      return new EnvironQueryOptions
      {
        IncludePreRelease = r.IncludePreRelease ?? l.IncludePreRelease,
        IncludeYanked = r.IncludeYanked ?? l.IncludeYanked,
        Limit = r.Limit ?? l.Limit,
      };
    }

    /// <summary>
    /// Equality compares each option value, treating null as distinct from any set value.
    /// Null is hashed as -1, which keeps false (0) apart from null.
    /// </summary>
    public bool Equals(EnvironQueryOptions other)
    {
      return IncludePreRelease == other.IncludePreRelease
          && IncludeYanked == other.IncludeYanked
          && Limit == other.Limit;
    }

    public override bool Equals(object obj)
    {
      if (obj is EnvironQueryOptions)
      {
        EnvironQueryOptions other = (EnvironQueryOptions)obj;
        return Equals(other);
      }
      return false;
    }

    public override int GetHashCode()
    {
      unchecked
      {
        var hash = 17;
        hash = hash * 23 + (IncludePreRelease.HasValue ? IncludePreRelease.Value.GetHashCode() : -1);
        hash = hash * 23 + (IncludeYanked.HasValue ? IncludeYanked.Value.GetHashCode() : -1);
        hash = hash * 23 + (Limit.HasValue ? Limit.Value.GetHashCode() : -1);
        return hash;
      }
    }

    /// <summary>
    /// Keys that are absent leave the current values untouched, so reading into an existing
    /// instance merges the two.
    /// </summary>
    public void Read(IReader reader)
    {
      if (reader.TryReadBoolean("includePrerelease", out var includePrerelease))
        IncludePreRelease = includePrerelease;
      if (reader.TryReadBoolean("includeYanked", out var includeYanked))
        IncludeYanked = includeYanked;
      if (reader.TryReadInt32("limit", out int limit))
        Limit = limit;
    }

    /// <summary>
    /// Null values are not written, so on reading back they stay null and the round trip is kept.
    /// </summary>
    public void Write(IWriter writer)
    {
      if (IncludePreRelease.HasValue)
        writer.WriteBoolean("includePrerelease", IncludePreRelease.Value);
      if (IncludeYanked.HasValue)
        writer.WriteBoolean("includeYanked", IncludeYanked.Value);
      if (Limit.HasValue)
        writer.WriteInt32("limit", Limit.Value);
    }
  }
}
