/*
 * Base for library filters that match paths and codes, with object equality and both operators
 * routed to the subclass's Equals(ILibraryFilter).
 */
using System;

namespace Rhino.Runtime.Code
{
  public abstract class LibraryFilter : ILibraryFilter
  {
    public static bool operator !=(LibraryFilter left, LibraryFilter right)
    {
      return !(left == right);
    }

    public static bool operator ==(LibraryFilter left, LibraryFilter right)
    {
      // A null left operand equals only a null right; otherwise the left's Equals decides.
      return left?.Equals(right) ?? right is null;
    }

    public abstract bool Matches(ILibraryPath path);
    public abstract bool Matches(ICode code);
    public abstract bool Equals(ILibraryFilter other);

    public override bool Equals(object obj)
    {
      if (obj is null) return false;
      if (ReferenceEquals(this, obj)) return true;
      // Objects that are not ILibraryFilter reach the abstract Equals as null.
      return Equals(obj as ILibraryFilter);
    }

    public override int GetHashCode()
    {
      return base.GetHashCode();
    }

  }
}
