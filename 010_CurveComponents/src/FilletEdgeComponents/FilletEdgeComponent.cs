/*
 * Fillets, chamfers or blends chosen edges of a brep, with a radius paired to each edge index.
 * SolveInstance clamps the blend and metric integers into the two lookup arrays. It then pads the
 * radii to match the indices, drops out-of-range, non-interior and zero-radius edges and merges
 * duplicate indices before calling Brep.CreateFilletEdges. Whenever there is nothing to do or the
 * operation fails, the input brep is passed through unchanged. BrepEdges is a separate static
 * helper that collects the edges matching a predicate together with their indices.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino;
using Rhino.Geometry;

namespace FilletEdgeComponents
{
  public sealed class FilletEdgeComponent : GH_Component
  {
    /// <summary>
    /// Indexed directly by the Blend input, so the order must match the named values 0–2 registered
    /// below.
    /// </summary>
    private static readonly BlendType[] _blends =
    {
      BlendType.Fillet,
      BlendType.Chamfer,
      BlendType.Blend
    };

    /// <summary>
    /// Indexed directly by the Metric input, in the same order as its named values.
    /// </summary>
    private static readonly RailType[] _metrics =
    {
      RailType.RollingBall,
      RailType.DistanceFromEdge,
      RailType.DistanceBetweenRails
    };

    public FilletEdgeComponent()
      : base("Fillet Edge", "FilEdge",
        "Fillet some edges of a brep.",
        "Surface", "Util")
    {
    }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddBrepParameter("Shape", "S", "Shape to fillet", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Blend", "B", "Fillet blend type", GH_ParamAccess.item, 0);
      pManager.AddIntegerParameter("Metric", "M", "Fillet metric type", GH_ParamAccess.item, 0);
      pManager.AddIntegerParameter("Edges", "E", "Edge indices to fillet", GH_ParamAccess.list);
      pManager.AddNumberParameter("Radii", "R", "Fillet radii/measures per edge", GH_ParamAccess.list);

      // With Edges and Radii optional, missing lists arrive as empty and the brep passes through
      // untouched.
      pManager[3].Optional = true;
      pManager[4].Optional = true;

      // Named values let users pick the integer modes by name from the parameter menu.
      var blend = pManager[1] as Param_Integer;
      if (blend != null)
      {
        blend.AddNamedValue("Fillet", 0);
        blend.AddNamedValue("Chamfer", 1);
        blend.AddNamedValue("Blend", 2);
      }

      var metric = pManager[2] as Param_Integer;
      if (metric != null)
      {
        metric.AddNamedValue("Rolling Ball", 0);
        metric.AddNamedValue("Edge Distance", 1);
        metric.AddNamedValue("Rail Distance", 2);
      }
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddBrepParameter("Result", "B", "Filleted Brep", GH_ParamAccess.item);
    }

    protected override System.Drawing.Bitmap Icon => CurveComponents.Properties.Resources.FilletEdge_24x24;

    public override Guid ComponentGuid => new Guid("{4B87EB13-F87C-4FF1-AE0E-6C9F1F2AECBD}");

    public override GH_Exposure Exposure => GH_Exposure.quinary;

    protected override void SolveInstance(IGH_DataAccess access)
    {
      Brep brep = null;
      int blend = 0;
      int metric = 0;

      // If any required input cannot be read, the component produces no output.
      if (!access.GetData(0, ref brep)) return;
      if (!access.GetData(1, ref blend)) return;
      if (!access.GetData(2, ref metric)) return;

      if (brep == null) return;

      // Out-of-range values clamp to the nearest end, e.g. -1 becomes Fillet and 5 becomes Blend,
      // each with a warning.
      if (blend < 0)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Blend type is invalid, circular fillet assumed.");
        blend = 0;
      }
      else if (blend > 2)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Blend type is invalid, smooth blend assumed.");
        blend = 2;
      }

      var b = _blends[blend];

      if (metric < 0)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Metric type is invalid, rolling ball assumed.");
        metric = 0;
      }
      else if (metric > 2)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Metric type is invalid, rail distance assumed.");
        metric = 2;
      }

      var m = _metrics[metric];

      var indices = new List<int>();
      var radii = new List<double>();

      access.GetDataList(3, indices);
      access.GetDataList(4, radii);

      // Extra radii could not be paired with an edge, so the brep is passed through unchanged.
      if (radii.Count > indices.Count)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "You may not specify more radii than edge indices.");
        access.SetData(0, brep);
        return;
      }

      if (indices.Count == 0)
      {
        access.SetData(0, brep);
        return;
      }

      if (radii.Count == 0)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "At least a single radius is required.");
        access.SetData(0, brep);
        return;
      }

      // Negative radii become zero here and are then removed by the zero-tolerance filter below.
      for (int i = 0; i < radii.Count; i++)
        if (radii[i] < 0.0)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Negative fillet radii will be ignored.");
          radii[i] = 0.0;
        }

      // Repeats the last radius so both lists align, e.g. indices [3,5,7] with radii [1,2] give
      // radii [1,2,2].
      while (radii.Count < indices.Count)
        radii.Add(radii[radii.Count - 1]);

      int edgeCount = brep.Edges.Count;

      // Iterating backwards keeps RemoveAt from shifting entries not yet visited; both lists lose
      // the same position so each index keeps its radius.
      for (int i = indices.Count - 1; i >= 0; i--)
      {
        if (indices[i] < 0 || indices[i] >= edgeCount)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Edge index exceeds the edge count of the brep.");
          indices.RemoveAt(i);
          radii.RemoveAt(i);
          continue;
        }

        // Valence classifies the edge by how many faces share it; only Interior edges survive the
        // switch.
        var adjacency = brep.Edges[indices[i]].Valence;

        switch (adjacency)
        {
          case EdgeAdjacency.Naked:
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Naked edges cannot be filleted.");
            indices.RemoveAt(i);
            radii.RemoveAt(i);
            break;
          case EdgeAdjacency.Interior:
            break;
          case EdgeAdjacency.NonManifold:
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Non-manifold edges cannot be filleted.");
            indices.RemoveAt(i);
            radii.RemoveAt(i);
            break;
          default:
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Non-interior edges cannot be filleted.");
            indices.RemoveAt(i);
            radii.RemoveAt(i);
            break;
        }
      }

      // Drops edges whose radius is at or below RhinoMath.ZeroTolerance, including those zeroed
      // from negative input.
      for (int i = indices.Count - 1; i >= 0; i--)
        if (radii[i] <= RhinoMath.ZeroTolerance)
        {
          indices.RemoveAt(i);
          radii.RemoveAt(i);
        }

      // If filtering left no edges, the original brep is output.
      if (indices.Count == 0)
      {
        access.SetData(0, brep);
        return;
      }

      // For each later entry, the first earlier duplicate keeps the larger radius and the later
      // one is removed. For example, indices [4,2,4] with radii [1,3,2] become [4,2] and [2,3].
      for (int i = indices.Count - 1; i > 0; i--)
        for (int j = 0; j < i; j++)
          if (indices[j] == indices[i])
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Edges may only be filleted once.");
            radii[j] = Math.Max(radii[i], radii[j]);
            indices.RemoveAt(i);
            radii.RemoveAt(i);
            break;
          }

      // Setback fillets are requested for every blend type except Chamfer.
      bool setbackFillets = b != BlendType.Chamfer;
      // The same list is passed as both start and end radii, so each edge gets a constant radius
      // along its length.
      var brepsOut = Brep.CreateFilletEdges(brep, indices, radii, radii, b, m, setbackFillets, DocumentTolerance(), DocumentAngleTolerance());

      if (brepsOut == null || brepsOut.Length == 0)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Fillet edge operation failed.");
        access.SetData(0, brep);
        return;
      }

      // Of several fragments, the first one with the highest face count is output, since only a
      // strictly larger count replaces it.
      if (brepsOut.Length > 1)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Fillet edge operation yielded disjoint fragments.");
        int index = -1;
        int faceCount = 0;

        for (int i = 0; i < brepsOut.Length; i++)
        {
          if (brepsOut[i].Faces.Count > faceCount)
          {
            index = i;
            faceCount = brepsOut[i].Faces.Count;
          }
        }

        access.SetData(0, brepsOut[index]);
      }
      else
      {
        access.SetData(0, brepsOut[0]);
      }
    }

    /// <summary>
    /// Returns the number of edges passing filter, with edges and indices filled in parallel. The
    /// arrays are sized to the full edge count, then trimmed to that number. A null brep or filter
    /// yields empty arrays and 0. Each BrepEdge is stored directly as a Curve.
    /// </summary>
    public static int BrepEdges(Brep brep, Func<BrepEdge, bool> filter, out Curve[] edges, out int[] indices)
    {
      if (brep == null || filter == null)
      {
        edges = new Curve[0];
        indices = new int[0];
        return 0;
      }

      int count = 0;
      int capacity = brep.Edges.Count;
      edges = new Curve[capacity];
      indices = new int[capacity];

      for (int i = 0; i < brep.Edges.Count; i++)
      {
        if (filter(brep.Edges[i]))
        {
          edges[count] = brep.Edges[i];
          indices[count] = i;
          count++;
        }
      }

      Array.Resize(ref edges, count);
      Array.Resize(ref indices, count);

      return count;
    }
  }
}
