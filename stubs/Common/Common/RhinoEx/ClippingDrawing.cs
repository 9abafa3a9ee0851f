// Stand-in for the helper library's slicing of objects by a plane.
using System;
using System.Collections.Generic;
using System.Threading;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace Common.RhinoEx
{
  public static class ClippingDrawing
  {
    /// <summary>
    /// Slices the records by the plane. A slice of no thickness is the section curves of each
    /// record (breps and extrusions through the host's plane intersection; curves give no slice);
    /// thick slices (solids between two planes) are not modelled here and give nothing.
    /// <paramref name="recordIndices"/> holds, for each slice, the index of its record.
    /// </summary>
    public static GeometryBase[] CreateSlices(ClippingDrawingInputs records, Plane plane, double thickness, double tolerance,
      IProgress<double> progress, CancellationToken cancellationToken, out bool canceled, out int[] recordIndices)
    {
      var slices = new List<GeometryBase>();
      var indices = new List<int>();
      canceled = false;

      for (int i = 0; i < (records?.Count ?? 0); i++)
      {
        if (cancellationToken.IsCancellationRequested) { canceled = true; break; }
        progress?.Report((double)i / records.Count);
        if (thickness > tolerance) continue;

        var (geometry, xform) = records[i];
        var placed = geometry.Duplicate();
        if (!placed.Transform(xform)) continue;

        Brep brep = placed as Brep ?? (placed as Extrusion)?.ToBrep();
        if (brep == null) continue;

        if (Intersection.BrepPlane(brep, plane, tolerance, out var curves, out _) && curves != null)
        {
          foreach (var curve in curves)
          {
            slices.Add(curve);
            indices.Add(i);
          }
        }
      }

      progress?.Report(1.0);
      recordIndices = indices.ToArray();
      return slices.ToArray();
    }
  }
}
