/*
 * Compares object references by document, reference serial number, object id and geometry
 * component, so two references to one brep edge match.
 */
using Rhino;
using Rhino.DocObjects;
using System.Collections.Generic;

namespace Commands.Commands.FillSrf
{
  internal class ObjRefComparer : IEqualityComparer<ObjRef>
  {
    public bool Equals(ObjRef x, ObjRef y)
    {
      return x.Document.RuntimeSerialNumber == y.Document.RuntimeSerialNumber
        && x.RuntimeSerialNumber == y.RuntimeSerialNumber
        && x.ObjectId == y.ObjectId
        && x.GeometryComponentIndex == y.GeometryComponentIndex;
    }

    public int GetHashCode(ObjRef obj)
    {
      // Hashes only fields that Equals also checks, so equal references always share a hash.
      return (int)obj.Document.RuntimeSerialNumber ^ obj.ObjectId.GetHashCode() ^ obj.GeometryComponentIndex.GetHashCode();
    }

    internal static ObjRefComparer Default = new ObjRefComparer();
  }
}
