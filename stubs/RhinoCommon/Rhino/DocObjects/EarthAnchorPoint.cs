// Stand-in for the host's earth anchor point: a model base point tied to a latitude, longitude and elevation.
using System;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  public class EarthAnchorPoint : IDisposable
  {
    public EarthAnchorPoint() { }

    public double EarthBasepointLatitude { get; set; } = RhinoMath.UnsetValue;
    public double EarthBasepointLongitude { get; set; } = RhinoMath.UnsetValue;
    public double EarthBasepointElevation { get; set; }
    public EarthCoordinateSystem EarthBasepointElevationCoordinateSystem { get; set; } = EarthCoordinateSystem.GroundLevel;
    public BasepointZero EarthBasepointElevationZero { get; set; } = BasepointZero.GroundLevel;
    public Point3d ModelBasePoint { get; set; } = Point3d.Origin;
    public Vector3d ModelNorth { get; set; } = Vector3d.YAxis;
    public Vector3d ModelEast { get; set; } = Vector3d.XAxis;
    public string Name { get; set; } = string.Empty;
    public string Description { get; set; } = string.Empty;

    public bool EarthLocationIsSet() { return RhinoMath.IsValidDouble(EarthBasepointLatitude) && RhinoMath.IsValidDouble(EarthBasepointLongitude); }
    public bool ModelLocationIsSet() { return ModelBasePoint.IsValid && !ModelNorth.IsZero && !ModelEast.IsZero; }
    /// <summary>The plane at the model base point with X east and Y north.</summary>
    public Plane GetModelCompass() { return new Plane(ModelBasePoint, ModelEast, ModelNorth); }
    public Plane GetEarthAnchorPlane(out Vector3d anchorNorth) { anchorNorth = ModelNorth; return GetModelCompass(); }
    /// <summary>Model to earth: degrees of latitude and longitude for X (east) and Y (north) in meters, elevation in meters.</summary>
    public Transform GetModelToEarthTransform(UnitSystem modelUnitSystem)
    {
      if (!EarthLocationIsSet() || !ModelLocationIsSet()) return Transform.Unset;
      double m = RhinoMath.MetersPerUnit(modelUnitSystem);
      const double metersPerDegree = 111319.49079327357;
      double lat = RhinoMath.ToRadians(EarthBasepointLatitude);
      var toCompass = Transform.ChangeBasis(Plane.WorldXY, GetModelCompass());
      var t = Transform.Identity;
      t.M00 = m / (metersPerDegree * Math.Max(1e-12, Math.Cos(lat))); t.M03 = EarthBasepointLongitude;
      t.M11 = m / metersPerDegree; t.M13 = EarthBasepointLatitude;
      t.M22 = m; t.M23 = EarthBasepointElevation;
      return t * toCompass;
    }
    public void Dispose() { }
  }
}
