// Stand-in for the host's block instance object.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  public class InstanceObject : RhinoObject
  {
    internal InstanceObject() { }

    InstanceReferenceGeometry Reference => (InstanceReferenceGeometry)m_geometry;
    internal Guid InstanceDefinitionId => Reference.ParentIdefId;
    public InstanceDefinition InstanceDefinition => Document?.InstanceDefinitions.FindId(InstanceDefinitionId);
    public Transform InstanceXform => Reference.Xform;
    public Point3d InsertionPoint => Reference.Xform * Point3d.Origin;

    /// <summary>The definition's objects with their attributes and placement transforms.</summary>
    public void Explode(bool explodeNestedInstances, out RhinoObject[] subObjects, out ObjectAttributes[] subObjectAttributes, out Transform[] subObjectTransforms)
    {
      var objs = new List<RhinoObject>(); var attrs = new List<ObjectAttributes>(); var xforms = new List<Transform>();
      Collect(InstanceDefinition, InstanceXform, explodeNestedInstances, objs, attrs, xforms, 0);
      subObjects = objs.ToArray(); subObjectAttributes = attrs.ToArray(); subObjectTransforms = xforms.ToArray();
    }
    /// <summary>As above; skipHiddenPieces leaves out the pieces whose attributes are hidden.</summary>
    public void Explode(bool explodeNestedInstances, Guid viewportId, bool skipHiddenPieces, out RhinoObject[] subObjects, out ObjectAttributes[] subObjectAttributes, out Transform[] subObjectTransforms)
    {
      // viewportId is ignored in this stub and only each piece's own Visible attribute decides
      // what is skipped, unlike the host, which uses the viewport to judge visibility there.
      Explode(explodeNestedInstances, out subObjects, out subObjectAttributes, out subObjectTransforms);
      if (!skipHiddenPieces) return;
      var keep = new List<int>();
      for (int i = 0; i < subObjects.Length; i++) if (subObjectAttributes[i] == null || subObjectAttributes[i].Visible) keep.Add(i);
      var o = subObjects; var a = subObjectAttributes; var x = subObjectTransforms;
      subObjects = keep.ConvertAll(i => o[i]).ToArray(); subObjectAttributes = keep.ConvertAll(i => a[i]).ToArray(); subObjectTransforms = keep.ConvertAll(i => x[i]).ToArray();
    }
    void Collect(InstanceDefinition idef, Transform xform, bool nested, List<RhinoObject> objs, List<ObjectAttributes> attrs, List<Transform> xforms, int depth)
    {
      if (idef == null || depth > 32) return;
      foreach (var o in idef.m_objects)
      {
        if (nested && o.Geometry is InstanceReferenceGeometry iref)
        {
          Collect(Document?.InstanceDefinitions.FindId(iref.ParentIdefId), xform * iref.Xform, true, objs, attrs, xforms, depth + 1);
          continue;
        }
        objs.Add(o); attrs.Add(o.Attributes?.Duplicate()); xforms.Add(xform);
      }
    }
    public RhinoObject[] GetSubObjects()
    {
      Explode(false, out var objs, out _, out _);
      return objs;
    }
    /// <summary>
    /// This stub checks only the instance's own definition, so a definition used deeper in the
    /// nesting gives false, unlike the host, which also finds nested use and reports its depth in
    /// nestingLevel.
    /// </summary>
    public bool UsesDefinition(int definitionIndex, out int nestingLevel)
    {
      nestingLevel = -1;
      var idef = InstanceDefinition;
      if (idef == null) return false;
      if (idef.Index == definitionIndex) { nestingLevel = 0; return true; }
      return false;
    }
  }
}
