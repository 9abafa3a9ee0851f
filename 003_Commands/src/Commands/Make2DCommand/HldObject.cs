using System;
using System.Collections.Generic;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Commands.Make2DCommand
{
  /// <summary>A piece of geometry given to the hidden line drawing, with where it came from (its object, layer and the clipping planes it takes part in).</summary>
  class HldObject
  {
    public HldObject(GeometryBase geom, Transform xform, Guid id, uint layerIndex, bool occlusion, List<ClippingPlaneObject> clippingPlaneObjects)
    {
      Geom = geom;
      Xform = xform;
      Id = id;
      LayerIndex = layerIndex;
      Occlusion = occlusion;
      ClippingPlaneObjects = clippingPlaneObjects;
    }
    public GeometryBase Geom { get; }
    public Transform Xform { get; }
    /// <summary>The document object (or block piece) the geometry belongs to.</summary>
    public Guid Id { get; }
    public uint LayerIndex { get; }
    /// <summary>Whether the geometry hides what lies behind it.</summary>
    public bool Occlusion { get; }
    public List<ClippingPlaneObject> ClippingPlaneObjects { get; }
  }
}
