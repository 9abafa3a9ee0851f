// Stand-in for the host's light: style, position, direction, colours and size.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Rhino.Geometry
{
  [Serializable]
  public class Light : GeometryBase
  {
    public Light() { }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Light;
    public LightStyle LightStyle { get; set; } = LightStyle.WorldPoint;
    public bool IsEnabled { get; set; } = true;
    public Guid Id { get; set; } = Guid.NewGuid();
    /// <summary>The index in the document's light table; -1 for a light that is no table entry.</summary>
    public int LightIndex { get; internal set; } = -1;
    public string Name { get; set; }
    public Point3d Location { get; set; } = Point3d.Origin;
    public Vector3d Direction { get; set; } = -Vector3d.ZAxis;
    public Vector3d PerpendicularDirection
    {
      get { var d = Direction; var p = Math.Abs(d.Z) < 0.9 ? Vector3d.CrossProduct(d, Vector3d.ZAxis) : Vector3d.CrossProduct(d, Vector3d.XAxis); p.Unitize(); return p; }
    }
    public Color Diffuse { get; set; } = Color.White;
    public Color Ambient { get; set; } = Color.Black;
    public Color Specular { get; set; } = Color.White;
    public double Intensity { get; set; } = 1.0;
    public double PowerWatts { get; set; }
    public double ShadowIntensity { get; set; } = 1.0;
    public double SpotAngleRadians { get; set; } = Math.PI / 4;
    public double SpotExponent { get; set; }
    public enum Attenuation { Constant = 0, Linear = 1, InverseSquared = 2 }
    public Attenuation AttenuationType { get; set; } = Attenuation.Constant;
    public double HotSpot { get; set; } = 0.5;
    public Vector3d Length { get; set; }
    public Vector3d Width { get; set; }

    public bool IsPointLight => LightStyle == LightStyle.WorldPoint || LightStyle == LightStyle.CameraPoint;
    public bool IsDirectionalLight => LightStyle == LightStyle.WorldDirectional || LightStyle == LightStyle.CameraDirectional;
    public bool IsSpotLight => LightStyle == LightStyle.WorldSpot || LightStyle == LightStyle.CameraSpot;
    public bool IsLinearLight => LightStyle == LightStyle.WorldLinear;
    public bool IsRectangularLight => LightStyle == LightStyle.WorldRectangular;
    public bool IsSunLight { get; internal set; }

    internal override IEnumerable<Point3d> DefiningPoints()
    {
      yield return Location;
      if (IsLinearLight || IsRectangularLight) yield return Location + Length;
      if (IsRectangularLight) { yield return Location + Width; yield return Location + Length + Width; }
    }
    internal override void ApplyTransform(Transform xform)
    {
      Location = xform * Location;
      var d = xform * Direction; Direction = d;
      Length = xform * Length; Width = xform * Width;
    }
  }
}
