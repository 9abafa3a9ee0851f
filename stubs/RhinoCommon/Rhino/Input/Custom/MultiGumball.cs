// Stand-in for the host's several-gumball point getter: each typed point drags the gumball whose
// origin lies nearest to it over to it (a free translation); nothing is drawn.
using System.Collections.Generic;
using Rhino.Geometry;
using Rhino.UI.Gumball;

namespace Rhino.Input.Custom
{
  public class MultiGumball : GetPoint
  {
    readonly List<(GumballObject gumball, GeometryBase geometry)> m_gumballs = new List<(GumballObject, GeometryBase)>();
    int m_picked = -1;
    GumballMode m_mode = GumballMode.None;
    double m_amount = RhinoMath.UnsetValue;

    /// <summary>A gumball with the given one's frame, moved to the origin, kept with its geometry.</summary>
    public int AddGumball(GumballObject gumball, Point3d origin, GeometryBase geometry)
    {
      var frame = gumball.Frame;
      var plane = frame.Plane; plane.Origin = origin; frame.Plane = plane;
      m_gumballs.Add((new GumballObject { Frame = frame }, geometry));
      return m_gumballs.Count - 1;
    }
    public int GumballCount => m_gumballs.Count;
    public GumballObject Gumball(int index) { return m_gumballs[index].gumball; }
    public GeometryBase Geometry(int index) { return m_gumballs[index].geometry; }

    /// <summary>True while a drag runs; a typed point ends its drag at once.</summary>
    public bool InDrag { get; private set; }

    /// <summary>Gets one point and drags the nearest gumball there: Success, Nothing on Enter, or Cancel.</summary>
    public Commands.Result TransformGumball()
    {
      m_picked = -1; m_mode = GumballMode.None; m_amount = RhinoMath.UnsetValue;
      AcceptNothing(true);
      if (Get() != GetResult.Point) return CommandResult();
      var p = Point();
      double best = double.MaxValue;
      for (int i = 0; i < m_gumballs.Count; i++)
      {
        double d = m_gumballs[i].gumball.Frame.Plane.Origin.DistanceTo(p);
        if (d < best) { best = d; m_picked = i; }
      }
      if (m_picked < 0) return Commands.Result.Success;
      var g = m_gumballs[m_picked].gumball;
      var frame = g.Frame; var plane = frame.Plane; plane.Origin = p; frame.Plane = plane; g.Frame = frame;
      m_mode = GumballMode.TranslateFree;
      m_amount = best;
      return Commands.Result.Success;
    }

    /// <summary>The gumball, mode and amount of the last drag; false when no gumball was picked.</summary>
    public bool GetTransform(ref int gumballIndex, ref GumballMode mode, ref double amount)
    {
      if (m_picked < 0) return false;
      gumballIndex = m_picked; mode = m_mode; amount = m_amount;
      return true;
    }
  }
}
