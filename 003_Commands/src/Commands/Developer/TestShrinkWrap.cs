/*
 * Hidden command that shrink-wraps the current selection into one mesh on a background task that
 * the user can cancel. If the first selected object is a point cloud, only that cloud is wrapped.
 * Otherwise all selected geometry is wrapped together, with render-quality meshing settings.
 */
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TestShrinkWrap : Command
	{
		public override string EnglishName => "TestShrinkWrapGeometry";

		protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
		{
			List<GeometryBase> selected = doc.Objects.GetSelectedObjects(false, false).Select(c => c.Geometry).ToList();
			var obj = doc.Objects.GetSelectedObjects(false, false).FirstOrDefault();

			var bb = doc.Objects.BoundingBox;
			// The target edge length is one hundredth of the whole document's bounding-box
			// diagonal, not the selection's; a 200-unit diagonal gives edges of 2.
			double distance = bb.Diagonal.Length / 100;
      var sw_params = new ShrinkWrapParameters
      {
        TargetEdgeLength = distance,
        Offset = 0,
        SmoothingIterations = 0,
        InflateVerticesAndPoints = true,
        FillHolesInInputObjects = true,
        PolygonOptimization = ShrinkWrapParameters.PolygonOptimizationLevel.AggressiveOnPoints
      };


			if (obj?.Geometry is PointCloud ptc)
			{
				 var gc = new GetCancel();
				 // The same cancel token is passed to the task and to ShrinkWrap, and Wait holds
				 // the command until the task ends.
				 Task<Mesh> task = Task.Run(() => Mesh.ShrinkWrap(ptc, sw_params, gc.Token), gc.Token);
				 gc.Wait(task, doc);
         Mesh? result = task.Result;
				 // A null result adds nothing, and the command still reports success.
				 if (result is not null)
					 doc.Objects.AddMesh(result);
			}
			else
			{
				var gc = new GetCancel();
				Task<Mesh> task = Task.Run(() => Mesh.ShrinkWrap(selected, sw_params, MeshingParameters.QualityRenderMesh, gc.Token), gc.Token);
				gc.Wait(task, doc);
				Mesh? result = task.Result;
				if (result is not null)
					doc.Objects.AddMesh(result);
			}

			doc.Views.Redraw();
			return Result.Success;
		}
	}
}
