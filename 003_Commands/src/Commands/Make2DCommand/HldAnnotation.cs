using System.Collections.Generic;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Commands.Make2DCommand
{
  /// <summary>An annotation copied into the drawing as it is (no hidden lines), with its place in the block it came from.</summary>
  class HldAnnotation
  {
    public HldAnnotation(AnnotationObjectBase annotation, uint layerIndex, Vector3d normal)
      : this(annotation, layerIndex, normal, Transform.Identity, null, null) { }
    public HldAnnotation(AnnotationObjectBase annotation, uint layerIndex, Vector3d normal, Transform xform, InstanceObject parent, InstanceObject immediateParent)
    {
      Annotation = annotation;
      LayerIndex = layerIndex;
      Normal = normal;
      Xform = xform;
      Parent = parent;
      ImmediateParent = immediateParent;
    }
    public AnnotationObjectBase Annotation { get; }
    public uint LayerIndex { get; }
    public Vector3d Normal { get; }
    /// <summary>Where the block it came from puts it (identity for a top-level annotation).</summary>
    public Transform Xform { get; }
    /// <summary>The top block instance it came from, and the innermost one; null for a top-level annotation.</summary>
    public InstanceObject Parent { get; }
    public InstanceObject ImmediateParent { get; }
    public List<ClippingPlaneObject> ClippingPlaneObjects { get; set; }
    /// <summary>The planes of the clipping planes it takes part in that are on in the drawn view.</summary>
    public List<Plane> ClipPlanes { get; set; }
  }
}
