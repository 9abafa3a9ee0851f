/*
 * Builds a planar mesh from the closed polylines the user selects. Each closed polyline's vertices
 * go into one shared list of 2D points, and each curve gets a closed loop of indices into that
 * list. Mesh.CreateFromClosedPolylinesAndPoints meshes these loops, and the mesh is added to the
 * document only if it is non-null and valid.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using System.Collections.Generic;
using System.Linq;


namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasaren2dMeshPolylineAndHoles : Command
  {
    public override string EnglishName { get { return "TestQuasarenMeshPolylineAndHoles"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = RhinoGet.GetMultipleObjects("Select a collection of closed polylines.", false, ObjectType.Curve, out var objectReferences);
      if (rc != Result.Success)
        return rc;

      // Objects that are not PolylineCurve instances, or are open, are dropped without notice, so
      // the count reported below can be smaller than the number selected.
      var listPolylineCurves = objectReferences
        .Select(r => r.Curve() as PolylineCurve)
        .Where(cc => cc != null)
        .Where(cc => cc.IsClosed)
        .Select(cc => cc.ToPolyline()).ToList();

      RhinoApp.WriteLine(listPolylineCurves.Count +
        " of your " + objectReferences.Length + " objects could be parsed into closed polylines.",
        listPolylineCurves.Count, objectReferences.Length);

      var list2dPoints = new List<Point2d>();

      var idxBoundaries = new int[listPolylineCurves.Count][];

      for (int i = 0; i < listPolylineCurves.Count; i++)
      {
        // A closed polyline repeats its start point at its end, so skipping the first point stores
        // each corner once; a square given as 5 points adds 4. Point2d keeps only X and Y.
        list2dPoints.AddRange(listPolylineCurves[i].Skip(1).Select(pp => new Point2d(pp)));
        int currBoundLen = listPolylineCurves[i].Count - 1;
        // Indexes the points just appended and repeats the first index to close the loop; if the
        // list already held 4 points and a square adds 4 more, the loop is 4,5,6,7,4.
        idxBoundaries[i] = Enumerable.Range(list2dPoints.Count - currBoundLen, currBoundLen).Append(list2dPoints.Count - currBoundLen).ToArray();
      }

      TesselationFailure messageFailure;
      var msh = Mesh.CreateFromClosedPolylinesAndPoints(list2dPoints.ToArray(), idxBoundaries, true, true, doc.ModelAbsoluteTolerance, out messageFailure);
      // A failure message is only printed; the null and validity check below decides whether
      // anything is added.
      if (messageFailure.Any())
        RhinoApp.Write(messageFailure.What);

      if (msh == null || !msh.IsValid)
        return Result.Nothing;


      doc.Objects.Add(msh);
      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
