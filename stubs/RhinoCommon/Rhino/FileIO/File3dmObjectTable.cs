// Stand-in for the objects of a model file held in memory: geometry with its attributes, by id.
using System;
using System.Collections.Generic;

namespace Rhino.FileIO
{
  public class File3dmObjectTable : IEnumerable<File3dmObject>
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
    /// <summary>Adds an object read from a model file or copied from a document, under its own id.</summary>
    internal void Add(Guid id, Geometry.GeometryBase geometry, DocObjects.ObjectAttributes attributes)
    {
      m_items.Add(new KeyValuePair<Guid, Tuple<Geometry.GeometryBase, DocObjects.ObjectAttributes>>(id, Tuple.Create(geometry, attributes)));
    }
    public File3dmObject FindId(Guid id)
    {
      int i = m_items.FindIndex(p => p.Key == id);
      return i < 0 ? null : new File3dmObject(m_items[i].Key, m_items[i].Value.Item1, m_items[i].Value.Item2);
    }
    public IEnumerator<File3dmObject> GetEnumerator()
    {
      foreach (var p in m_items) yield return new File3dmObject(p.Key, p.Value.Item1, p.Value.Item2);
    }
    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    public Guid AddBrep(Geometry.Brep brep, DocObjects.ObjectAttributes attributes) { return Add(brep, attributes); }
    public Guid AddCurve(Geometry.Curve curve, DocObjects.ObjectAttributes attributes) { return Add(curve, attributes); }
    public Guid AddBrep(Geometry.Brep brep) { return Add(brep, null); }
    public Guid AddCurve(Geometry.Curve curve) { return Add(curve, null); }
    public Guid AddMesh(Geometry.Mesh mesh) { return Add(mesh, null); }
    public Guid AddPoint(Geometry.Point3d point) { return point.IsValid ? Add(new Geometry.Point(point), null) : Guid.Empty; }
  }
}
