// Stand-in for the host's light table: light objects kept in memory, apart from the object table.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.DocObjects.Tables
{
  public sealed class LightTable : IEnumerable<LightObject>
  {
    readonly RhinoDoc m_doc;
    readonly List<LightObject> m_lights = new List<LightObject>();
    internal LightTable(RhinoDoc doc) { m_doc = doc; }

    public RhinoDoc Document => m_doc;
    public int Count => m_lights.Count;
    public LightObject this[int index] => index >= 0 && index < m_lights.Count ? m_lights[index] : null;
    public Render.Sun Sun => m_doc.RenderSettings.Sun;
    /// <summary>The headlight used when the document has no lights: a camera-directional light that is no table entry.</summary>
    public LightObject DefaultLight
    {
      get
      {
        var light = new Light { LightStyle = LightStyle.CameraDirectional, Direction = -Vector3d.ZAxis, Id = Guid.Empty };
        var obj = new LightObject { m_geometry = light, m_attributes = m_doc.CreateDefaultAttributes(), Document = m_doc, Index = -1 };
        return obj;
      }
    }

    public int Add(Light light) { return Add(light, null); }
    /// <summary>
    /// Adds a copy of the light and raises no RhinoDoc.LightTableEvent. Modify, Delete and Undelete
    /// raise none either. This differs from RhinoCommon, which reports each change to the light
    /// table through that event.
    /// </summary>
    public int Add(Light light, ObjectAttributes attributes)
    {
      if (light == null) return -1;
      var obj = new LightObject();
      var copy = (Light)light.Duplicate();
      obj.m_geometry = copy;
      var attrs = attributes?.Duplicate() ?? m_doc.CreateDefaultAttributes();
      attrs.ObjectId = copy.Id == Guid.Empty || m_lights.Any(l => l.Id == copy.Id) ? Guid.NewGuid() : copy.Id;
      copy.Id = attrs.ObjectId;
      if (!string.IsNullOrEmpty(copy.Name) && string.IsNullOrEmpty(attrs.Name)) attrs.Name = copy.Name;
      obj.Id = attrs.ObjectId;
      obj.m_attributes = attrs;
      obj.Document = m_doc;
      obj.Index = m_lights.Count;
      copy.LightIndex = obj.Index;
      copy.IsDocumentControlled = true;
      m_lights.Add(obj);
      m_doc.Modified = true;
      return obj.Index;
    }
    public LightObject FindIndex(int index) { return this[index]; }
    public int Find(Guid id, bool ignoreDeleted)
    {
      var l = m_lights.FirstOrDefault(x => x.Id == id && (!ignoreDeleted || !x.IsDeleted));
      return l?.Index ?? -1;
    }
    public bool Modify(int index, Light newSettings)
    {
      var obj = this[index];
      if (obj == null || newSettings == null) return false;
      var copy = (Light)newSettings.Duplicate();
      copy.Id = obj.Id;
      copy.IsDocumentControlled = true;
      obj.m_geometry = copy;
      return true;
    }
    public bool Modify(Guid id, Light newSettings) { return Modify(Find(id, true), newSettings); }
    public bool Delete(int index, bool quiet)
    {
      var obj = this[index];
      if (obj == null || obj.IsDeleted) return false;
      obj.IsDeleted = true;
      return true;
    }
    public bool Undelete(int index)
    {
      var obj = this[index];
      if (obj == null || !obj.IsDeleted) return false;
      obj.IsDeleted = false;
      return true;
    }
    public IEnumerator<LightObject> GetEnumerator() { return m_lights.Where(l => !l.IsDeleted).GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
