// Stand-in for the objects of a model file held in memory: geometry with its attributes, by id.
using System;
using System.Collections.Generic;

namespace Rhino.FileIO
{
  public class File3dmObjectTable
  {
    readonly List<KeyValuePair<Guid, Tuple<Geometry.GeometryBase, DocObjects.ObjectAttributes>>> m_items = new List<KeyValuePair<Guid, Tuple<Geometry.GeometryBase, DocObjects.ObjectAttributes>>>();
    internal File3dmObjectTable() { }
    public int Count => m_items.Count;
    Guid Add(Geometry.GeometryBase geometry, DocObjects.ObjectAttributes attributes)
    {
      if (geometry == null) return Guid.Empty;
      var id = Guid.NewGuid();
      m_items.Add(new KeyValuePair<Guid, Tuple<Geometry.GeometryBase, DocObjects.ObjectAttributes>>(id, Tuple.Create(geometry.Duplicate(), attributes)));
      return id;
    }
    public Guid AddBrep(Geometry.Brep brep, DocObjects.ObjectAttributes attributes) { return Add(brep, attributes); }
    public Guid AddCurve(Geometry.Curve curve, DocObjects.ObjectAttributes attributes) { return Add(curve, attributes); }
  }
}
