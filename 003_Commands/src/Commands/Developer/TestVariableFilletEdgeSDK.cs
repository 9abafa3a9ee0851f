/*
 * Lets the user pick edges of one brep, gives each edge a fillet distance of 1 at both ends and
 * 0.5 at its midpoint, then builds chamfer, fillet and blend results and adds every non-null
 * result brep to the document. One loop fills the edge index list and the distance map, keyed by
 * edge index. All three blend types then reuse both.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Similar to VarFilletEdge Command, this command showcase how to create variable radius chamfers, fillets and blends using BrepEdgeFilletDistance
  /// </summary>
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.Hidden)]
  public class TestVariableFilletEdgeSDK : Command
  {
    public override string EnglishName => "TestFilletEdgeDotNetSDK";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var getEdge = new GetObject();
      getEdge.DisablePreSelect();
      getEdge.SetCommandPrompt("Select edges to fillet");
      getEdge.GeometryFilter = ObjectType.EdgeFilter | ObjectType.Curve;

      // Asks for at least one edge with no upper limit. A cancel or any other non-object result
      // ends the command with Success and adds nothing.
      var rc = getEdge.GetMultiple(1, 0);
      if (rc != GetResult.Object)
        return Result.Success;

      var objects = getEdge.Objects();

      var edgeIndices = new List<int>();
      Brep brep = null;
      var distances = new Dictionary<int, IList<BrepEdgeFilletDistance>>();
      foreach (var obj in objects)
      {
        var edge = obj.Edge();
        if (edge == null)
          return Result.Failure;

        // Edges from an object other than the first one picked abort the command.
        if (obj.ObjectId != objects[0].ObjectId)
          return Result.Failure;

        edgeIndices.Add(edge.EdgeIndex);
        // The brep comes from the first edge only. The object id check above keeps later edges on
        // that same brep.
        if (brep == null)
          brep = edge.Brep;

        var fillet_distances = new List<BrepEdgeFilletDistance>(3)
        {
          new BrepEdgeFilletDistance(edge.Domain.Min,1),
          new BrepEdgeFilletDistance(edge.Domain.Mid,0.5),
          new BrepEdgeFilletDistance(edge.Domain.Max,1)
        };

        RhinoApp.WriteLine($"Adding edge {edge.EdgeIndex} for fillet using parameters {string.Join(", ", fillet_distances.Select(ed => ed.EdgeParameter))}" +
                           $" and distances {string.Join(", ", fillet_distances.Select(ed => ed.FilletDistance))}");

        // Dictionary.Add throws on a key already present, so a repeated edge index stops the loop
        // here.
        distances.Add(edge.EdgeIndex, fillet_distances);
      }

      var types = new BlendType[]{ BlendType.Chamfer, BlendType.Fillet, BlendType.Blend };
      foreach (var type in types)
      {
        // Each pass sends the same brep, indices and distances, so each blend type adds its own
        // result set.
        var results = Brep.CreateFilletEdgesVariableRadius(brep, edgeIndices, distances, type, RailType.RollingBall, false, doc.ModelAbsoluteTolerance, doc.ModelAngleToleranceDegrees);
        if (results != null)
        {
          foreach (var entry in results.Where(entry => entry != null))
            doc.Objects.AddBrep(entry);
        }
      }

      return Result.Success;
    }
  }
}
