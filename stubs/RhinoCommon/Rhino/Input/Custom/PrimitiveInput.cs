// The typed input of the host's primitive getters (cone, cylinder, torus...): a base point with the face
// counts as options, then sizes as numbers.
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  internal static class PrimitiveInput
  {
    /// <summary>A point; the options VerticalFaces, AroundFaces and, when asked for, CapStyle (3 triangles, 4 quads) change the counts.</summary>
    internal static Result GetPoint(string prompt, ref int vertical, int verticalMinimum, ref int around, int aroundMinimum, ref int capStyle, bool withCapStyle, out Point3d point)
    {
      point = Point3d.Unset;
      var ov = new OptionInteger(System.Math.Max(vertical, verticalMinimum), verticalMinimum, 1000);
      var oa = new OptionInteger(System.Math.Max(around, aroundMinimum), aroundMinimum, 1000);
      var oc = new OptionInteger(capStyle == 4 ? 4 : 3, 3, 4);
      for (; ; )
      {
        var gp = new GetPoint();
        gp.SetCommandPrompt(prompt);
        gp.AddOptionInteger("VerticalFaces", ref ov);
        gp.AddOptionInteger("AroundFaces", ref oa);
        if (withCapStyle) gp.AddOptionInteger("CapStyle", ref oc);
        var r = gp.Get();
        if (r == GetResult.Option) continue;
        if (r != GetResult.Point) return gp.CommandResult();
        point = gp.Point();
        vertical = ov.CurrentValue; around = oa.CurrentValue;
        if (withCapStyle) capStyle = oc.CurrentValue;
        return Result.Success;
      }
    }

    /// <summary>A size greater than zero; Enter takes the default when it is one.</summary>
    internal static Result GetSize(string prompt, double defaultValue, out double value)
    {
      value = defaultValue;
      var gn = new GetNumber();
      gn.SetCommandPrompt(prompt);
      if (defaultValue > 0) gn.SetDefaultNumber(defaultValue);
      gn.SetLowerLimit(0.0, true);
      gn.AcceptNothing(defaultValue > 0);
      var r = gn.Get();
      if (r == GetResult.Nothing && defaultValue > 0) return Result.Success;
      if (r != GetResult.Number) return gn.CommandResult();
      value = gn.Number();
      return Result.Success;
    }

    /// <summary>The plane at the point whose Z axis is the world Z axis.</summary>
    internal static Plane VerticalPlane(Point3d origin) { var p = Plane.WorldXY; p.Origin = origin; return p; }
  }
}
