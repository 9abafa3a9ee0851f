/*
 * Hidden command that asks for one curve, adds two gumballs sharing one GumballObject, one at the
 * world origin and one at the pick point, then repeats interactive transforms, printing each
 * status line, until a transform returns anything but Success.
 */
namespace Commands.Commands.Developer
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.Hidden)]
  public class TestGumballs : Rhino.Commands.Command
  {
    public static TestGumballs Instance { get; private set; }
    /// <summary>
    /// Each construction stores itself in the static Instance property.
    /// </summary>
    public TestGumballs() => Instance = this;
    public override string EnglishName => "TestGumballs";

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var rc = Rhino.Input.RhinoGet.GetOneObject("Select curve", false, Rhino.DocObjects.ObjectType.Curve, out Rhino.DocObjects.ObjRef objRef);
      if (rc != Rhino.Commands.Result.Success)
        return rc;

      var curve = objRef.Curve();
      var point = objRef.SelectionPoint();
      // With no recorded pick point, the curve's midpoint is used instead.
      if (point == Rhino.Geometry.Point3d.Unset)
        point = curve.PointAtMid;

      // Add gumball at world origin and selection point
      var options = new CustomGumballs();
      var gumballObject = new Rhino.UI.Gumball.GumballObject();

      options.AddGumball(gumballObject, Rhino.Geometry.Point3d.Origin, null);
      options.AddGumball(gumballObject, point, curve);

      do
      {
        rc = options.TransformGumball();
        Rhino.RhinoApp.WriteLine(options.TransformText());
      }
      while (rc == Rhino.Commands.Result.Success);

      // Ending with Nothing counts as a normal finish; other results pass through unchanged.
      if (rc == Rhino.Commands.Result.Nothing)
        return Rhino.Commands.Result.Success;

      return rc;
    }
  }
}
