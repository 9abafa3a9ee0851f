// Stand-in for the host's line getter: two typed points.
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetLine : System.IDisposable
  {
    public GetLine() { }
    /// <summary>With CPlaneNormalVector, Enter at the second point takes the construction plane's normal from the first.</summary>
    public GetLineMode GetLineMode { get; set; }
    public void Dispose() { }
    public bool AcceptZeroLengthLine { get; set; }
    public string FirstPointPrompt { get; set; } = "Start of line";
    public string SecondPointPrompt { get; set; } = "End of line";
    public string MidPointPrompt { get; set; }
    public bool FixedLength { get; set; }
    /// <summary>The other ways to give a line (bisector, normal, angled...) are not offered on the console: two points only.</summary>
    public void EnableAllVariations(bool enable) { }
    public void SetFirstPoint(Point3d point) { m_first = point; }
    Point3d m_first = Point3d.Unset;
    public Result Get(out Line line)
    {
      line = Line.Unset;
      var a = m_first;
      if (!a.IsValid)
      {
        var gp = new GetPoint(); gp.SetCommandPrompt(FirstPointPrompt);
        if (gp.Get() != GetResult.Point) return gp.CommandResult();
        a = gp.Point();
      }
      for (; ; )
      {
        var g2 = new GetPoint(); g2.SetCommandPrompt(SecondPointPrompt); g2.SetBasePoint(a, true);
        bool normal = GetLineMode == GetLineMode.CPlaneNormalVector;
        g2.AcceptNothing(normal);
        var got = g2.Get();
        if (normal && got == GetResult.Nothing)
        {
          line = new Line(a, a + RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ConstructionPlane().Normal);
          return Result.Success;
        }
        if (got != GetResult.Point) return g2.CommandResult();
        var b = g2.Point();
        if (!AcceptZeroLengthLine && a.DistanceTo(b) <= RhinoMath.ZeroTolerance) { RhinoApp.WriteLine("The line has no length."); continue; }
        line = new Line(a, b);
        return Result.Success;
      }
    }
  }
}
