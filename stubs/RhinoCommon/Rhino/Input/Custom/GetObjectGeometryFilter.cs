// Stand-in for the host's custom object filter of an object getter.
namespace Rhino.Input.Custom
{
  public delegate bool GetObjectGeometryFilter(DocObjects.RhinoObject rhObject, Geometry.GeometryBase geometry, Geometry.ComponentIndex componentIndex);
}
