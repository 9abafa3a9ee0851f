/*
 * Treats two fill inputs as equal when their object references match; type, continuity and domain
 * are ignored.
 */
using System.Collections.Generic;

namespace Commands.Commands.FillSrf
{
  internal class ObjRefContinuityComparer : IEqualityComparer<ObjRefContinuity>
  {
    public bool Equals(ObjRefContinuity x, ObjRefContinuity y)
    {
      return ObjRefComparer.Default.Equals(x.ObjRef, y.ObjRef);
    }

    public int GetHashCode(ObjRefContinuity obj)
    {
      // Hashes the same fields as ObjRefComparer, so equal inputs share a hash.
      return obj.GetHashCode();
    }

    internal static IEqualityComparer<ObjRefContinuity> Default { get; } = new ObjRefContinuityComparer();
  }
}
