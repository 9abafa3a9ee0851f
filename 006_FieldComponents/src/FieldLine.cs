/*
 * Traces a field line from a start point. The field, the point, an accuracy hint, a step count and
 * a chosen integration scheme are handed to the field's SolveSteps, and the returned points are
 * joined into a polyline. Inputs are read in order and any missing one ends the solve. A
 * non-positive step count or an unknown solver number also stops it.
 */
using System;
using System.Drawing;

using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;

using Rhino.Display;
using Rhino.Collections;
using System.Linq;

namespace FieldComponents
{
  /// <summary>
  /// Component to compute the field line through a point
  /// </summary>
  public class FieldLine : GH_Component
  {
    /// <summary>
    /// Initializes a new instance of the FieldLine class.
    /// </summary>
    public FieldLine()
      : base("Field Line", "FLine", "Compute the field line through a certain point", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_FieldLine_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.tertiary; } }
    public override Guid ComponentGuid { get { return new Guid("{ADD6BE3E-C57F-4740-96E4-5680ABAA9169}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field to evaluate", GH_ParamAccess.item);
      pManager.AddPointParameter("Point", "P", "Point to start from", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Steps", "N", "Number of samples", GH_ParamAccess.item, 1000);
      pManager.AddNumberParameter("Accuracy", "A", "Accuracy hint (will only be loosely obeyed)", GH_ParamAccess.item, 0.1);
      pManager.AddIntegerParameter("Method", "M", "Solver (1=Euler, 2=RK2, 3=RK3, 4=RK4)", GH_ParamAccess.item, 3);

      // Named values let users pick the solver by name; their numbers must match the cases of the
      // switch in SolveInstance.
      var param = pManager[4] as Param_Integer;
      if(param != null)
      {
        param.AddNamedValue("Euler", 1);
        param.AddNamedValue("Runge-Kutta Second Order", 2);
        param.AddNamedValue("Runge-Kutta Third Order", 3);
        param.AddNamedValue("Runge-Kutta Fourth Order", 4);
      }
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Curve approximation of field line through P", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      GH_Field field = null;
      if (!DA.GetData(0, ref field)) return;
      
      Point3d point = Point3d.Origin;
      if (!DA.GetData(1, ref point)) return;

      int steps = 0;
      if (!DA.GetData(2, ref steps)) return;
      // A zero or negative step count ends the solve silently, without a runtime message.
      if (steps <= 0) return;

      double accuracy = 0.1;
      if (!DA.GetData(3, ref accuracy)) return;

      int method = 0;
      if (!DA.GetData(4, ref method)) return;

      GH_DifferentialSolver solver = default(GH_DifferentialSolver);
      Point3dList list;

      // Maps 1 to 4 onto Euler and Runge-Kutta of order two to four. Any other integer, including
      // 0, raises an error and produces no curve.
      switch(method)
      {
        case 1:
          solver = GH_DifferentialSolver.Euler; 
          break;
        case 2:
          solver = GH_DifferentialSolver.RungeKutta2; 
          break;
        case 3:
          solver = GH_DifferentialSolver.RungeKutta3; 
          break;
        case 4:
          solver = GH_DifferentialSolver.RungeKutta4; 
          break;
        default:
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid solver type");
          return;
      }

      // SolveSteps receives the accuracy only as a hint and steps as the sample count; its result
      // can come back null, which is checked next.
      list = field.SolveSteps(point, accuracy, steps, solver);
      // A polyline needs at least two points, so a null list or a list with fewer points is
      // reported as an unsolved line.
      if(list == null || list.Count < 2)
      {
        this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Field line could not be solved");
        return;
      }

      DA.SetData(0, new Polyline(list));
    }
  }
}
