// Stand-in for the host's block instance geometry: a definition id and a placement transform.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class InstanceReferenceGeometry : GeometryBase
  {
    public InstanceReferenceGeometry(Guid instanceDefinitionId, Transform transform) { ParentIdefId = instanceDefinitionId; Xform = transform; }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.InstanceReference;
    public Guid ParentIdefId { get; private set; }
    public Transform Xform { get; private set; }

    internal override void ApplyTransform(Transform xform) { Xform = xform * Xform; }
    /// <summary>The definition's geometry, placed, from the open document that has the definition.</summary>
    internal override IEnumerable<Point3d> DefiningPoints()
    {
      DocObjects.InstanceDefinition idef = null;
      foreach (var doc in RhinoDoc.OpenDocuments(true)) { idef = doc.InstanceDefinitions.FindId(ParentIdefId); if (idef != null) break; }
      if (idef == null) yield break;
      foreach (var obj in idef.GetObjects())
      {
        var bb = obj.Geometry?.GetBoundingBox(Xform) ?? BoundingBox.Unset;
        if (!bb.IsValid) continue;
        foreach (var c in bb.GetCorners()) yield return c;
      }
    }
  }
}
