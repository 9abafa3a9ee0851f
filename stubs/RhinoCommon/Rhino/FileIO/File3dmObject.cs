// Stand-in for an object of a model file held in memory: its id, geometry and attributes.
using System;

namespace Rhino.FileIO
{
  public class File3dmObject
  {
    internal File3dmObject(Guid id, Geometry.GeometryBase geometry, DocObjects.ObjectAttributes attributes)
    {
      Id = id; Geometry = geometry; Attributes = attributes;
    }
    public Guid Id { get; }
    public Geometry.GeometryBase Geometry { get; }
    public DocObjects.ObjectAttributes Attributes { get; }
  }
}
