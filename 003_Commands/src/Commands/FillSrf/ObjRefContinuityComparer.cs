using Rhino;
using Rhino.DocObjects;
using System.Collections.Generic;

namespace Commands.Commands.FillSrf
{
  /// <summary>
  /// Two constraints match when they name the same document, reference serial, object and
  /// component. Continuity and type are ignored, so the ordered set keeps a single entry per
  /// referenced component.
  /// </summary>
  internal class ObjRefContinuityComparer : IEqualityComparer<ObjRefContinuity>
  {
    public bool Equals(ObjRefContinuity x, ObjRefContinuity y)
    {
      return x.ObjRef.Document.RuntimeSerialNumber == y.ObjRef.Document.RuntimeSerialNumber
        && x.ObjRef.RuntimeSerialNumber == y.ObjRef.RuntimeSerialNumber
        && x.ObjRef.ObjectId == y.ObjRef.ObjectId
        && x.ObjRef.GeometryComponentIndex == y.ObjRef.GeometryComponentIndex;
    }

    public int GetHashCode(ObjRefContinuity obj)
    {
      return obj.GetHashCode();
    }

    internal static IEqualityComparer<ObjRefContinuity> Default { get; } = new ObjRefContinuityComparer();
  }
}
