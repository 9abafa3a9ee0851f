/*
 * Compares wrapped references by document serial number, reference serial number, object id and
 * component index.
 */
using Rhino;
using Rhino.DocObjects;
using System.Collections.Generic;

namespace Commands.Commands.Patch
{
  class ObjRefContinuityComparer : IEqualityComparer<ObjRefContinuity>
  {
    internal static IEqualityComparer<ObjRefContinuity> Default { get; } = new ObjRefContinuityComparer();

    public bool Equals(ObjRefContinuity x, ObjRefContinuity y) => 
      x.ObjRef.Document.RuntimeSerialNumber == y.ObjRef.Document.RuntimeSerialNumber && 
      x.ObjRef.RuntimeSerialNumber == y.ObjRef.RuntimeSerialNumber && 
      x.ObjRef.ObjectId == y.ObjRef.ObjectId && 
      x.ObjRef.GeometryComponentIndex == y.ObjRef.GeometryComponentIndex;
    /// <summary>
    /// Hashes a subset of the compared fields through ObjRefContinuity, so equal items always hash
    /// equally.
    /// </summary>
    public int GetHashCode(ObjRefContinuity obj) => obj.GetHashCode();
  }
}
