/*
 * Treats two object references as equal when they have the same document serial number, object id
 * and component index, and hashes those same three values.
 */
using Rhino;
using Rhino.DocObjects;
using System.Collections.Generic;

namespace Commands.Commands.Patch
{
  class ObjRefComparer : IEqualityComparer<ObjRef>
  {
    internal static ObjRefComparer Default { get; } = new ObjRefComparer();

    public bool Equals(ObjRef x, ObjRef y) => x.Document.RuntimeSerialNumber == y.Document.RuntimeSerialNumber && x.ObjectId == y.ObjectId && x.GeometryComponentIndex == y.GeometryComponentIndex;
    public int GetHashCode(ObjRef obj) => (int)(obj.Document.RuntimeSerialNumber ^ obj.ObjectId.GetHashCode() ^ obj.GeometryComponentIndex.GetHashCode());
  }
}
