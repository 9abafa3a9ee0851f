/*
 * Shape kinds with explicit codes: each Z variant adds 10 to the plain code and each M variant
 * adds 20, as in Point 1, PointZ 11, PointM 21, while MultiPatch stands alone at 31.
 */
namespace IOComponents.ShapeFile
{
  internal enum ShapeType
  {
    Null = 0,
    Point = 1,
    PolyLine = 3,
    Polygon = 5,
    MultiPoint = 8,
    PointZ = 11,
    PolyLineZ = 13,
    PolygonZ = 15,
    MultiPointZ = 18,
    PointM = 21,
    PolyLineM = 23,
    PolygonM = 25,
    MultiPointM = 28,
    MultiPatch = 31
  }
}
