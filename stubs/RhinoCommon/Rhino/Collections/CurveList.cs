// Stand-in for the host's list of curves.
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.Collections
{
  public class CurveList : RhinoList<Curve>
  {
    public CurveList() { }
    public CurveList(int initialCapacity) : base(initialCapacity) { }
    public CurveList(IEnumerable<Curve> collection) : base(collection) { }
  }
}
