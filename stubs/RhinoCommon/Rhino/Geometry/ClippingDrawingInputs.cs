// Stand-in for the host's list of the objects a clipping drawing is made from: geometry with the transform that places it,
// and, for document objects, the object's id, attributes and section style.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  public sealed class ClippingDrawingInputs : IDisposable
  {
    internal sealed class Record
    {
      public GeometryBase Geometry;
      public Transform Xform;
      public Guid ObjectId;
      public ObjectAttributes Attributes;
      public SectionStyle SectionStyle;
    }

    readonly List<Record> m_records = new List<Record>();

    public int Count => m_records.Count;

    /// <summary>Adds a record: the index it got, or -1 when there is no geometry or the transform is not valid.</summary>
    public int Add(GeometryBase geometry, Transform xform)
    {
      return Add(new Record { Geometry = geometry, Xform = xform });
    }

    int Add(Record record)
    {
      if (record.Geometry == null || !record.Xform.IsValid) return -1;
      m_records.Add(record);
      return m_records.Count - 1;
    }

    /// <summary>
    /// Adds the objects the clipping plane clips (its participation lists, when on, decide),
    /// block instances as the pieces of their definitions. The number of records added; 0 when
    /// the plane is not a clipping plane of the document.
    /// </summary>
    public int AddFromDocument(RhinoDoc doc, Guid clippingPlaneId, IEnumerable<RhinoObject> objects)
    {
      if (!(doc?.Objects.FindId(clippingPlaneId) is ClippingPlaneObject plane) || objects == null) return 0;
      var surface = plane.ClippingPlaneGeometry;
      int added = 0;
      foreach (var obj in objects)
      {
        if (obj == null || obj.Id == clippingPlaneId || obj is ClippingPlaneObject || !Participates(surface, obj)) continue;
        if (obj is InstanceObject instance)
        {
          instance.Explode(true, out var pieces, out var attributes, out var xforms);
          for (int i = 0; i < pieces.Length; i++)
            if (Add(new Record { Geometry = pieces[i].Geometry, Xform = xforms[i], ObjectId = obj.Id, Attributes = attributes[i] ?? obj.Attributes, SectionStyle = (attributes[i] ?? obj.Attributes)?.ComputedSectionStyle(doc, obj.Attributes, true, clippingPlaneId) }) >= 0)
              added++;
          continue;
        }
        if (Add(new Record { Geometry = obj.Geometry, Xform = Transform.Identity, ObjectId = obj.Id, Attributes = obj.Attributes, SectionStyle = obj.Attributes?.ComputedSectionStyle(doc, null, true, clippingPlaneId) }) >= 0)
          added++;
      }
      return added;
    }

    static bool Participates(ClippingPlaneSurface surface, RhinoObject obj)
    {
      if (!surface.ParticipationListsEnabled) return true;
      surface.GetClipParticipation(out var ids, out var layers, out bool exclude);
      bool listed = System.Linq.Enumerable.Contains(ids, obj.Id) || System.Linq.Enumerable.Contains(layers, obj.Attributes?.LayerIndex ?? -1);
      return listed != exclude;
    }

    internal (GeometryBase Geometry, Transform Xform) this[int index] => (m_records[index].Geometry, m_records[index].Xform);
    internal Record RecordAt(int index) => index >= 0 && index < m_records.Count ? m_records[index] : null;

    public void Dispose() { m_records.Clear(); }
  }
}
