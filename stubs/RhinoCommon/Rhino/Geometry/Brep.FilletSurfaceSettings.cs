// Stand-in for the host's settings of a fillet or chamfer surface between two faces.
namespace Rhino.Geometry
{
  public partial class Brep
  {
    public class FilletSurfaceSettings
    {
      internal enum Kind { RationalArc, NonRational, G2Blend, Chamfer }
      internal Kind Type { get; private set; }
      internal double Radius0 { get; private set; }
      /// <summary>The second set-back distance of a chamfer (on the second face).</summary>
      internal double Radius1 { get; private set; }
      internal double Tolerance { get; private set; }
      internal int Degree { get; private set; }
      internal double TanSlider { get; private set; }
      internal double InnerSlider { get; private set; }
      internal bool Trim { get; private set; }
      internal bool Extend { get; private set; }
      public bool ContinueAcrossTangentFaces { get; set; }

      FilletSurfaceSettings() { }

      public static FilletSurfaceSettings CreateRationalArcSettings(double radius, double tolerance, bool trim, bool extend)
      {
        return new FilletSurfaceSettings { Type = Kind.RationalArc, Radius0 = radius, Radius1 = radius, Tolerance = tolerance, Trim = trim, Extend = extend };
      }
      public static FilletSurfaceSettings CreateNonRationalSettings(double radius, double tolerance, int degree, double tanSlider, double innerSlider, bool trim, bool extend)
      {
        return new FilletSurfaceSettings { Type = Kind.NonRational, Radius0 = radius, Radius1 = radius, Tolerance = tolerance, Degree = degree, TanSlider = tanSlider, InnerSlider = innerSlider, Trim = trim, Extend = extend };
      }
      public static FilletSurfaceSettings CreateG2BlendSettings(double radius, double tolerance, bool trim, bool extend)
      {
        return new FilletSurfaceSettings { Type = Kind.G2Blend, Radius0 = radius, Radius1 = radius, Tolerance = tolerance, Trim = trim, Extend = extend };
      }
      public static FilletSurfaceSettings CreateChamferSettings(double distance0, double distance1, double tolerance, bool trim, bool extend)
      {
        return new FilletSurfaceSettings { Type = Kind.Chamfer, Radius0 = distance0, Radius1 = distance1, Tolerance = tolerance, Trim = trim, Extend = extend };
      }
    }
  }
}
