/*
 * Clears the per-face color on each face of the first selected Brep or SubD object, then commits
 * the object and redraws the views. Selection is limited twice: once by geometry type and once by
 * a custom filter on the object class. Only the first object reference is used. A SurfaceObject
 * passes both filters but matches neither branch below, so it is left unchanged.
 */
namespace Commands.Commands.TestCommands
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestClearPerFaceColors : Rhino.Commands.Command
  {
    public override string EnglishName => "TestClearPerFaceColors";

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      using (Rhino.Input.Custom.GetObject go = new Rhino.Input.Custom.GetObject())
      {
        go.SetCommandPrompt("Select surface");
        go.GeometryFilter = Rhino.DocObjects.ObjectType.Surface | Rhino.DocObjects.ObjectType.SubD | Rhino.DocObjects.ObjectType.Brep;
        // This filter runs in addition to GeometryFilter, so a candidate must pass both checks to
        // be selectable.
        go.SetCustomGeometryFilter((Rhino.DocObjects.RhinoObject rhObject, Rhino.Geometry.GeometryBase geometry, Rhino.Geometry.ComponentIndex componentIndex) =>
        {
          return (rhObject is Rhino.DocObjects.BrepObject) || (rhObject is Rhino.DocObjects.SurfaceObject) || (rhObject is Rhino.DocObjects.SubDObject);
        });
        go.Get();
        if (go.CommandResult() != Rhino.Commands.Result.Success)
          return go.CommandResult();
        var objrefs = go.Objects();
        if (objrefs == null || objrefs.Length < 1)
          return Rhino.Commands.Result.Nothing;

        if (objrefs[0].Object() is Rhino.DocObjects.BrepObject brep_obj)
        {
          var brep = brep_obj.BrepGeometry;
          for (int i = 0; i < brep.Faces.Count; i++)
          {
            // Assigning Color.Empty is how each face's color is cleared here.
            brep.Faces[i].PerFaceColor = System.Drawing.Color.Empty;
          }
          // CommitChanges is called once after the loop, so all face edits are committed together
          // before the redraw.
          brep_obj.CommitChanges();
          doc.Views.Redraw();
        }

        if (objrefs[0].Object() is Rhino.DocObjects.SubDObject subd_obj)
        {
          var subd = subd_obj.Geometry as Rhino.Geometry.SubD;

          // The SubD branch follows the same pattern as the Brep branch: clear each face, then
          // commit once and redraw.
          foreach (var face in subd.Faces)
          {
            face.PerFaceColor = System.Drawing.Color.Empty;
          }

          subd_obj.CommitChanges();
          doc.Views.Redraw();
        }

        // Only the first reference is disposed, since it is the only one the command used.
        objrefs[0].Dispose();
      }

      return Rhino.Commands.Result.Success;
    }
  }
}
