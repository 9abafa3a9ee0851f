// Stand-in for the host's sphere getter: a typed center point, then the radius as a number.
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetSphere
  {
    public GetSphere() { }
    public double DefaultSize { get; set; } = 1.0;
    public Result Get(out Sphere sphere)
    {
      sphere = Sphere.Unset;
      var gp = new GetPoint(); gp.SetCommandPrompt("Center of sphere");
      if (gp.Get() != GetResult.Point) return gp.CommandResult();
      var center = gp.Point();
      var gn = new GetNumber(); gn.SetCommandPrompt("Radius"); gn.SetDefaultNumber(DefaultSize); gn.SetLowerLimit(0.0, true);
      if (gn.Get() != GetResult.Number) return gn.CommandResult();
      sphere = new Sphere(center, gn.Number());
      return Result.Success;
    }
  }
}
