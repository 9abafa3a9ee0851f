/*
 * Draws edge-continuity evaluation results into Rhino viewports: coloured edge wires, hair graphs
 * of sampled G0/G1/G2 deviations, value labels for selected dots, and visibility of the dots' UI
 * labels, which are hidden when hidden behind mesh geometry. The same drawing routines run in two
 * modes through ConduitArgs. CalculateBoundingBox runs them in Measure mode so the view's clipping
 * box includes the graphs. PostDrawObjects runs them in Draw mode to render. DrawForeground
 * recomputes occlusion through UpdateOcclusion and then sets each dot's UIDot.Visible. All shared
 * state lives in the view model, plus two caches here: the occlusion key and the SubD occluder
 * meshes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Color = System.Drawing.Color;

namespace Commands.Commands.GlobalEdgeContinuity
{
  internal class EvalDotsConduit : DisplayConduit
  {
    /// <summary>
    /// Flags read by the shared drawing code: Draw sends geometry to the pipeline, Measure grows
    /// ConduitArgs.BoundingBox, and Both does the two in one pass.
    /// </summary>
    [Flags]
    internal enum ConduitMode
    {
      Draw = 1 << 0,
      Measure = 1 << 1,
      Both = Draw | Measure
    }

    /// <summary>
    /// BoundingBox must stay a field: calls such as args.BoundingBox.Union then change this
    /// instance's box in place, whereas through a property they would change only a copy and the
    /// measurement would be lost.
    /// </summary>
    internal class ConduitArgs
    {
      public RhinoDoc RhinoDoc;
      public DisplayPipeline Display;
      public BoundingBox BoundingBox;
      public ConduitMode Mode;
    }

    /// <summary>
    /// Tuple built by UpdateOcclusion on its last full pass; an equal key skips recomputation, and
    /// null forces the next pass to recompute.
    /// </summary>
    private object _occlusionKey;
    private RhinoDoc Doc { get; }
    public GlobalEdgeContinuityViewModel Model { get; }
    /// <summary>
    /// Overwritten for each dot in DrawWireframe with that dot's level colour.
    /// </summary>
    private Color Color { get; set; } = Color.AliceBlue;
    /// <summary>
    /// Used for the leader lines and per-sample dots drawn in DrawOverlay.
    /// </summary>
    private Color MyColor { get; set; } = Color.AliceBlue;
    private Color warningColor = Color.FromArgb(230, 0, 0);
    private Color PassColor = Color.FromArgb(76, 160, 50);

    public EvalDotsConduit(RhinoDoc doc, GlobalEdgeContinuityViewModel model)
    {
      Doc = doc;
      Model = model;
    }

    internal bool shouldBeVisible(EvalDot dot)
    {
      return Model.Session.IsVisible(dot);
    }

    /// <summary>
    /// A dot the user has selected always gets a graph; otherwise ContinuityClassifier decides from
    /// its evaluation, level and the current profile.
    /// </summary>
    private bool HasGraph(EvalDot dot)
    {
      bool userSelected = Model.CurrentDotIndices.Contains(dot.id);
      return userSelected ||
             ContinuityClassifier.HasGraph(dot.Evaluation, dot.Level, Model.CurrentProfile);
    }

    /// <summary>
    /// Builds hair graphs for the continuity type in DotMode, drawing or measuring them according
    /// to args.Mode. It returns early for another document, for no dots, or for a hidden conduit.
    /// </summary>
    internal void DrawGraphs(ConduitArgs args)
    {
      if (args.RhinoDoc.RuntimeSerialNumber != Model.Doc.RuntimeSerialNumber) return;
      if (Model.EvaluationDots.Count == 0) return;
      if (!Model.CurrentProfile.ConduitVisible) return;

      // Hair length scales with the average length of the visible edges. For example, edges of 20
      // and 40 units average 30, so edgeLengthFactor is 3.
      var edgeLengths = new List<double>();
      foreach (EvalDot edot in Model.EvaluationDots)
      {
        if (!shouldBeVisible(edot)) continue;
        edgeLengths.Add(edot.Edge.GetLength());
      }

      if (!edgeLengths.Any()) return;
      double edgeLengthFactor = edgeLengths.Average() / 10;

      // Normalises G0 hairs against g0Graph, which is never below DMax. A dot can be added twice,
      // but that does not change the Max. For example, with DMax 0.1 and G0Limit 0.01, dots of
      // 0.05 and 0.3 give g0Graph 0.3.
      void CreateG0Graphs()
      {
        var g0Graph = Model.CurrentProfile.DMax;
        var localMaxDists = new List<double>();

        foreach (EvalDot dot in Model.EvaluationDots)
        {
          if (!shouldBeVisible(dot)) continue;
          if (dot.MaxDist <= Model.CurrentProfile.DMax) localMaxDists.Add(dot.MaxDist);
          if (dot.MaxDist > ContinuityClassifier.G0Limit(Model.CurrentProfile)) localMaxDists.Add(dot.MaxDist);
        }

        if (localMaxDists.Count > 0)
          g0Graph = Math.Max(localMaxDists.Max(), Model.CurrentProfile.DMax);

        foreach (EvalDot dot in Model.EvaluationDots)
        {
          if (!shouldBeVisible(dot)) continue;
          // With G0GraphScale 1, g0Graph 0.3 and edgeLengthFactor 3, a sample distance of 0.3
          // gives a half-hair of 0.3 × (1/0.3) × 3 = 3 units along the normal, so the hair is 6
          // units long.
          double factor = 1 / g0Graph * Model.CurrentProfile.G0GraphScale;
          if (!HasGraph(dot)) continue;

          // The point lists exist only in Draw mode; every later use is behind the same flag, so
          // they are never touched while null.
          List<Point3d> surfaceList = args.Mode.HasFlag(ConduitMode.Draw) ? new List<Point3d>() : null;
          List<Point3d> normalList = args.Mode.HasFlag(ConduitMode.Draw) ? new List<Point3d>() : null;

          for (int i = 0; i < dot.Evaluation.Samples.Count; i++)
          {
            // Samples without a normal are left out of the hairs and of both polylines, so the
            // polylines join across them.
            if (dot.Evaluation.Samples[i].Normal == Vector3d.Unset) continue;

            Point3d pt0 = dot.Evaluation.Samples[i].Location;
            Vector3d e = Vector3d.Zero;
            // A zero distance leaves e at zero, so top and bottom coincide with the surface point.
            if (dot.Evaluation.Samples[i].Distance != 0)
              e = dot.Evaluation.Samples[i].Normal * dot.Evaluation.Samples[i].Distance * factor * edgeLengthFactor;

            // The hair is symmetric about the sample location: top lies against the normal and
            // bottom lies along it.
            Point3d top = pt0 - e;
            Point3d bottom = pt0 + e;

            // Points are collected before the length check, so zero-length samples still shape the
            // two envelope polylines even though they get no hair or bounding-box contribution.
            if (args.Mode.HasFlag(ConduitMode.Draw))
            {
              surfaceList.Add(top);
              normalList.Add(bottom);
            }

            if (new Line(pt0, top).Length < 1E-08) continue;
            // Hairs whose distance exceeds the profile's G0 limit are drawn red; the rest use
            // PassColor.
            Color col = dot.Evaluation.Samples[i].Distance > ContinuityClassifier.G0Limit(Model.CurrentProfile)
              ? Color.Red : PassColor;
            if (args.Mode.HasFlag(ConduitMode.Draw))
              args.Display.DrawLine(top, bottom, col);
            if (args.Mode.HasFlag(ConduitMode.Measure))
            {
              args.BoundingBox.Union(top);
              args.BoundingBox.Union(bottom);
            }
          }

          // Two blue polylines join the hair tips on each side, outlining the graph.
          if (args.Mode.HasFlag(ConduitMode.Draw))
          {
            args.Display.DrawPolyline(surfaceList, Color.Blue, 1);
            args.Display.DrawPolyline(normalList, Color.Blue, 1);
          }
        }
      }

      // Same layout as the G0 graph, with the angle as the magnitude. Only dots at or above G0
      // whose MaxAngle is below AMax are collected, and g1Graph is never below AMax.
      void CreateG1Graphs()
      {
        var g1Graph = Model.CurrentProfile.AMax;
        var localMaxAngles = new List<double>();

        foreach (EvalDot dot in Model.EvaluationDots)
        {
          if (!shouldBeVisible(dot)) continue;
          if (dot.Level >= ContinuityType.G0 && dot.MaxAngle < Model.CurrentProfile.AMax)
            localMaxAngles.Add(dot.MaxAngle);
        }

        if (localMaxAngles.Count > 0)
          g1Graph = Math.Max(localMaxAngles.Max(), Model.CurrentProfile.AMax);

        // Computed once for every dot. With g1Graph equal to AMax 1.0, G1GraphScale 2 and
        // edgeLengthFactor 3, an angle of 0.5 gives a half-hair of 3 units.
        double factor = 1 / g1Graph * Model.CurrentProfile.G1GraphScale;

        foreach (EvalDot dot in Model.EvaluationDots)
        {
          if (!shouldBeVisible(dot)) continue;
          if (!HasGraph(dot)) continue;

          List<Point3d> surfaceList = args.Mode.HasFlag(ConduitMode.Draw) ? new List<Point3d>() : null;
          List<Point3d> normalList = args.Mode.HasFlag(ConduitMode.Draw) ? new List<Point3d>() : null;

          for (int i = 0; i < dot.Evaluation.Samples.Count; i++)
          {
            if (dot.Evaluation.Samples[i].Normal == Vector3d.Unset) continue;

            Point3d pt0 = dot.Evaluation.Samples[i].Location;
            Vector3d e = Vector3d.Zero;
            if (dot.Evaluation.Samples[i].Angle != 0)
              e = dot.Evaluation.Samples[i].Normal * dot.Evaluation.Samples[i].Angle * factor * edgeLengthFactor;

            Point3d top = pt0 - e;
            Point3d bottom = pt0 + e;

            if (args.Mode.HasFlag(ConduitMode.Draw))
            {
              surfaceList.Add(top);
              normalList.Add(bottom);
            }

            if (new Line(pt0, top).Length < 1E-08) continue;
            // Red once the angle exceeds the profile's angular tolerance ATol.
            Color col = dot.Evaluation.Samples[i].Angle > Model.CurrentProfile.ATol ? Color.Red : PassColor;
            if (args.Mode.HasFlag(ConduitMode.Draw))
              args.Display.DrawLine(top, bottom, col);
            if (args.Mode.HasFlag(ConduitMode.Measure))
            {
              args.BoundingBox.Union(top);
              args.BoundingBox.Union(bottom);
            }
          }

          if (args.Mode.HasFlag(ConduitMode.Draw))
          {
            args.Display.DrawPolyline(surfaceList, Color.Blue, 1);
            args.Display.DrawPolyline(normalList, Color.Blue, 1);
          }
        }
      }

      // Same layout again, with the relative curvature deviation as the magnitude. It is
      // normalised by g2Graph, which is never below CRMax.
      void CreateG2Graphs()
      {
        var g2Graph = Model.CurrentProfile.CRMax;
        var localMaxRels = new List<double>();

        foreach (EvalDot dot in Model.EvaluationDots)
        {
          if (!shouldBeVisible(dot)) continue;
          if (dot.Level >= ContinuityType.G1 && dot.MaxRel < Model.CurrentProfile.CRMax)
            localMaxRels.Add(dot.MaxRel);
        }

        if (localMaxRels.Count > 0)
          g2Graph = Math.Max(localMaxRels.Max(), Model.CurrentProfile.CRMax);

        double factor = 1 / g2Graph * Model.CurrentProfile.G2GraphScale;

        foreach (EvalDot dot in Model.EvaluationDots)
        {
          if (!shouldBeVisible(dot)) continue;
          if (!HasGraph(dot)) continue;

          List<Point3d> surfaceList = args.Mode.HasFlag(ConduitMode.Draw) ? new List<Point3d>() : null;
          List<Point3d> normalList = args.Mode.HasFlag(ConduitMode.Draw) ? new List<Point3d>() : null;

          for (int i = 0; i < dot.Evaluation.Samples.Count; i++)
          {
            if (dot.Evaluation.Samples[i].Normal == Vector3d.Unset) continue;
            // NaN deviations are skipped before any arithmetic, because NaN would make top and
            // bottom invalid points.
            if (double.IsNaN(dot.Evaluation.Samples[i].RelativeDeviation)) continue;

            Point3d pt0 = dot.Evaluation.Samples[i].Location;
            double relativeDeviation = dot.Evaluation.Samples[i].RelativeDeviation;
            // A zero check is not needed here, since a zero deviation already yields the zero
            // vector.
            Vector3d e = dot.Evaluation.Samples[i].Normal * relativeDeviation * factor * edgeLengthFactor;

            Point3d top = pt0 - e;
            Point3d bottom = pt0 + e;

            if (args.Mode.HasFlag(ConduitMode.Draw))
            {
              surfaceList.Add(top);
              normalList.Add(bottom);
            }

            if (new Line(pt0, top).Length < 1E-08) continue;
            // Red once the relative deviation exceeds CRTol.
            Color col = dot.Evaluation.Samples[i].RelativeDeviation > Model.CurrentProfile.CRTol
              ? Color.Red : PassColor;
            if (args.Mode.HasFlag(ConduitMode.Draw))
              args.Display.DrawLine(top, bottom, col);
            if (args.Mode.HasFlag(ConduitMode.Measure))
            {
              args.BoundingBox.Union(top);
              args.BoundingBox.Union(bottom);
            }
          }

          if (args.Mode.HasFlag(ConduitMode.Draw))
          {
            args.Display.DrawPolyline(surfaceList, Color.Blue, 1);
            args.Display.DrawPolyline(normalList, Color.Blue, 1);
          }
        }
      }

      // At most one graph family is drawn per pass; a DotMode outside G0–G2 draws no graph.
      if (Model.CurrentProfile.DotMode == ContinuityType.G0) CreateG0Graphs();
      if (Model.CurrentProfile.DotMode == ContinuityType.G1) CreateG1Graphs();
      if (Model.CurrentProfile.DotMode == ContinuityType.G2) CreateG2Graphs();
    }

    /// <summary>
    /// Measures what PostDrawObjects would draw so that the view includes wires and graphs.
    /// Session.ProcessGripDrag is called on every bounding-box pass, before measuring. If nothing
    /// was measured, the box stays empty and is not included.
    /// </summary>
    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
      if (e.RhinoDoc.RuntimeSerialNumber != Model.Doc.RuntimeSerialNumber) return;
      Model.Session.ProcessGripDrag();
      var args = new ConduitArgs
      {
        Mode = ConduitMode.Measure,
        RhinoDoc = e.RhinoDoc,
        Display = e.Display,
        BoundingBox = BoundingBox.Empty
      };
      if (Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Labels)) DrawWireframe(args);
      if (Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Graphs)) DrawGraphs(args);
      if (args.BoundingBox.IsValid)
        e.IncludeBoundingBox(args.BoundingBox);
    }

    /// <summary>
    /// Draws the edge wires, then the graphs. Exceptions from the graphs are swallowed; they are
    /// printed only when a debugger is attached and the RhinoApp user check passes.
    /// </summary>
    protected override void PostDrawObjects(DrawEventArgs e)
    {
      if (e.RhinoDoc.RuntimeSerialNumber != Model.Doc.RuntimeSerialNumber) return;
      if (Model.EvaluationDots.Count == 0) return;
      if (!Model.CurrentProfile.ConduitVisible) return;

      var args = new ConduitArgs
      {
        Mode = ConduitMode.Draw,
        RhinoDoc = e.RhinoDoc,
        Display = e.Display,
        BoundingBox = BoundingBox.Empty
      };

      if (Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Labels)) DrawWireframe(args);
      if (!Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Graphs)) return;
      try
      {
        DrawGraphs(args);
      }
      catch (Exception ex)
      {
        if (Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
        {
          RhinoApp.WriteLine("error in conduit");
          RhinoApp.WriteLine(ex.Message);
        }
      }
    }

    /// <summary>
    /// Draws or measures each visible edge in its level colour. The z-bias is set to NearPlane so
    /// wires win over coincident surface edges. Depth testing is turned off only when the display
    /// attributes report shading off; missing attributes count as shaded. Both settings are
    /// restored in finally, even after an exception.
    /// </summary>
    private void DrawWireframe(ConduitArgs e)
    {
      if (e.RhinoDoc.RuntimeSerialNumber != Model.Doc.RuntimeSerialNumber) return;
      bool shading = e.Display.DisplayPipelineAttributes?.ShadingEnabled ?? true;
      ZBiasMode zBias = e.Display.ZBiasMode;
      e.Display.ZBiasMode = ZBiasMode.NearPlane;
      if (!shading) e.Display.EnableDepthTesting(false);

      try
      {
        foreach (EvalDot dot in Model.EvaluationDots)
        {
          if (!shouldBeVisible(dot)) continue;
          // G0, G1 and G2 map to the profile's colours and None to its fail colour; any other
          // level falls back to AliceBlue.
          Color = dot.Level switch
          {
            ContinuityType.G0 => Model.CurrentProfile.G0Color.ToSystemDrawing(),
            ContinuityType.G1 => Model.CurrentProfile.G1Color.ToSystemDrawing(),
            ContinuityType.G2 => Model.CurrentProfile.G2Color.ToSystemDrawing(),
            ContinuityType.None => Model.CurrentProfile.FailColor.ToSystemDrawing(),
            _ => Color.AliceBlue
          };
          if (e.Mode.HasFlag(ConduitMode.Draw))
            e.Display.DrawCurve(dot.Edge, Color, Model.CurrentProfile.WireThickness);
          if (e.Mode.HasFlag(ConduitMode.Measure))
            e.BoundingBox.Union(dot.Edge.GetBoundingBox(false));
        }
      }
      catch (Exception ex)
      {
        if (Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
          RhinoApp.WriteLine(ex.Message);
      }
      finally
      {
        if (!shading) e.Display.EnableDepthTesting(true);
        e.Display.ZBiasMode = zBias;
      }
    }

    /// <summary>
    /// Labels only the selected dots. With exactly one selected, every tenth sample also gets a
    /// value dot. Every selected dot that passes the visibility check gets a "Max:" dot coloured by
    /// pass or fail.
    /// </summary>
    protected override void DrawOverlay(DrawEventArgs e)
    {
      if (e.RhinoDoc.RuntimeSerialNumber != Model.Doc.RuntimeSerialNumber) return;
      if (Model.EvaluationDots.Count == 0) return;
      if (!Model.CurrentProfile.ConduitVisible) return;

      Point3d cameraLocation = e.Viewport.CameraLocation;
      Vector3d cameraZ = e.Viewport.CameraZ;

      if (Model.CurrentDotIndices.Count == 0) return;

      bool soloMode = Model.CurrentDotIndices.Count == 1;

      foreach (int selectedId in Model.CurrentDotIndices)
      {
        var dot = Model.EvaluationDots.FirstOrDefault(d => d.id == selectedId);
        if (dot == null) continue;

        // The leader runs along camera-up and is 40 pixels long at MinG0. For example, at 8 pixels
        // per unit it is 5 world units.
        var vec = e.Viewport.CameraY;
        e.Viewport.GetWorldToScreenScale(dot.MinG0, out double pixelsPerUnit);
        vec = vec * (40 / pixelsPerUnit);

        try
        {
          if (soloMode)
          {
            IReadOnlyList<EvaluationPoint> samples = dot.Evaluation.Samples;
            // The sample indices are ordered by ascending projection of camera-to-sample onto
            // CameraZ, so the labels are drawn in depth order.
            List<(int Index, double ZProjection)> sortedIndexList =
              [.. samples
                .Select((s, i) =>
                {
                  var toSample = s.Location - cameraLocation;
                  var zProjection = Vector3d.Multiply(toSample, cameraZ);
                  return new
                  {
                    Index = i,
                    ZProjection = zProjection
                  };
                })
                .OrderBy(x => x.ZProjection)
                .Select(x => (x.Index, x.ZProjection))];
            // Only indices divisible by 10 are labelled. For example, 25 samples give labels at 0,
            // 10 and 20.
            var selectedSampleIndices = Enumerable.Range(0, dot.Evaluation.Samples.Count)
              .Where(i => i % 10 == 0)
              .ToHashSet();
            foreach ((int Index, double _) in sortedIndexList)
            {
              if (!selectedSampleIndices.Contains(Index)) continue;
              if (!shouldBeVisible(dot)) continue;
              var sample = dot.Evaluation.Samples[Index];
              var pt0 = sample.Location;
              var pt1 = pt0 + vec;
              string text;

              // G1 and G2 values use three decimals; distances use Model.Precision decimals. For
              // example, Precision 4 gives "0.0123". Invariant culture keeps the decimal point
              // fixed.
              text = Model.CurrentProfile.DotMode switch
              {
                ContinuityType.G1 => sample.Angle.ToString("F3", CultureInfo.InvariantCulture),
                ContinuityType.G2 => string.Format(CultureInfo.InvariantCulture, "{0:F3}", sample.RelativeDeviation),
                _ => sample.Distance.ToString($"F{Model.Precision}", CultureInfo.InvariantCulture)
              };

              e.Display.DrawLine(pt0, pt1, MyColor);
              var dott = new TextDot(text, pt1)
              {
                FontHeight = Model.CurrentProfile.TextDotHeight
              };
              e.Display.DrawDot(dott, MyColor, Color.Black, MyColor);
            }
          }

          if (shouldBeVisible(dot))
          {
            // The label is anchored at the location of the maximum for the current mode; any mode
            // other than G1 or G2 uses MaxG0.
            var pt = dot.MaxG0;
            switch (Model.CurrentProfile.DotMode)
            {
              case ContinuityType.G1:
                pt = dot.MaxG1;
                break;
              case ContinuityType.G2:
                pt = dot.MaxG2;
                break;
            }

            string str = Model.CurrentProfile.DotMode switch
            {
              ContinuityType.G1 => dot.MaxAngle.ToString("F3", CultureInfo.InvariantCulture) ?? "",
              ContinuityType.G2 => dot.MaxRel.ToString("F3", CultureInfo.InvariantCulture) ?? "",
              _ => dot.MaxDist.ToString("F" + Model.Precision.ToString(), CultureInfo.InvariantCulture) ?? ""
            };

            str = "Max: " + str;
            // Uses the same thresholds as the hair colours, so a red "Max" dot matches red hairs.
            var isWarning = Model.CurrentProfile.DotMode switch
            {
              ContinuityType.G1 => dot.MaxAngle > Model.CurrentProfile.ATol,
              ContinuityType.G2 => dot.MaxRel > Model.CurrentProfile.CRTol,
              _ => dot.MaxDist > ContinuityClassifier.G0Limit(Model.CurrentProfile)
            };
            var textDots = new TextDot(str, pt + vec)
            {
              FontHeight = Model.CurrentProfile.TextDotHeight
            };
            e.Display.DrawLine(pt, pt + vec, MyColor);
            if (isWarning)
              e.Display.DrawDot(textDots, warningColor, Color.White, warningColor);
            else
              e.Display.DrawDot(textDots, PassColor, Color.White, PassColor);
          }
        }
        catch (Exception ex)
        {
          if (Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
          {
            RhinoApp.WriteLine("error in dot conduit");
            RhinoApp.WriteLine("Samples: {0}", dot.Evaluation.Samples.Count);
            RhinoApp.WriteLine(ex.Message);
          }
        }
      }
    }

    /// <summary>
    /// Occlusion is recomputed for the document's active viewport only when labels are shown. Each
    /// label then needs labels on, session visibility, the dot's own distance filter, and either
    /// selection or no occlusion.
    /// </summary>
    protected override void DrawForeground(DrawEventArgs e)
    {
      if (e.RhinoDoc == null) return;
      if (e.RhinoDoc.RuntimeSerialNumber != Model.Doc.RuntimeSerialNumber) return;

      bool showLabels = Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Labels);
      if (showLabels)
        UpdateOcclusion(Doc.Views.ActiveView?.ActiveViewport);

      foreach (EvalDot dot in Model.EvaluationDots)
      {
        bool passesDistFilter = dot.UIDot.DetermineDotVisibility();
        bool isSelected = Model.CurrentDotIndices.Contains(dot.id);
        dot.UIDot.Visible = showLabels
                            && shouldBeVisible(dot)
                            && passesDistFilter
                            && (isSelected || !dot.Occluded);
      }
    }

    /// <summary>
    /// Meshes built from SubD objects, keyed by object id and stored with the object's
    /// RuntimeSerialNumber; a different serial causes a rebuild.
    /// </summary>
    private readonly Dictionary<Guid, (uint Serial, Mesh Mesh)> _subdOccluders =
      new Dictionary<Guid, (uint Serial, Mesh Mesh)>();

    /// <summary>
    /// Marks dots whose line of sight is blocked by render meshes of the session's objects. The
    /// object ids come from Guids and autoAddedIds; the HashSet removes ids that appear in both.
    /// </summary>
    private void UpdateOcclusion(RhinoViewport vp)
    {
      if (vp == null || Model.EvaluationDots.Count == 0) return;
      var occluders = new List<Mesh>();
      var occluderBoxes = new List<BoundingBox>();
      var occluderUnion = BoundingBox.Empty;
      var relevant = new HashSet<Guid>(Model.Session.Guids.Concat(Model.Session.autoAddedIds));
      foreach (Guid id in relevant)
      {
        RhinoObject ro = Doc.Objects.FindId(id);
        if (ro == null) continue;
        if (ro.Geometry is SubD sd)
        {
          // A SubD without an existing surface mesh cache is skipped, so it occludes nothing on
          // this pass.
          if (!sd.SurfaceMeshCacheExists(false, false, false)) continue;
          if (!_subdOccluders.TryGetValue(id, out var cached) || cached.Serial != ro.RuntimeSerialNumber)
          {
            cached = (ro.RuntimeSerialNumber, Mesh.CreateFromSubD(sd));
            _subdOccluders[id] = cached;
          }
          if (cached.Mesh != null && cached.Mesh.Faces.Count > 0)
          {
            occluders.Add(cached.Mesh);
            occluderBoxes.Add(cached.Mesh.GetBoundingBox(false));
            occluderUnion.Union(occluderBoxes[occluderBoxes.Count - 1]);
          }
          continue;
        }
        // Objects other than SubD contribute their render meshes; objects with no meshes, and
        // meshes with no faces, are ignored.
        var meshes = ro.GetMeshes(Rhino.Geometry.MeshType.Render);
        if (meshes == null) continue;
        foreach (var m in meshes)
        {
          if (m == null || m.Faces.Count == 0) continue;
          occluders.Add(m);
          occluderBoxes.Add(m.GetBoundingBox(false));
          occluderUnion.Union(occluderBoxes[occluderBoxes.Count - 1]);
        }
      }
      // Cache entries for objects no longer in the session are removed after the loop, because the
      // key set cannot change during the enumeration.
      if (_subdOccluders.Count > 0)
      {
        List<Guid> stale = null;
        foreach (Guid gid in _subdOccluders.Keys)
        {
          if (!relevant.Contains(gid)) (stale ??= new List<Guid>()).Add(gid);
        }
        if (stale != null)
        {
          foreach (Guid gid in stale) _subdOccluders.Remove(gid);
        }
      }

      // With nothing to occlude, every dot is marked visible and the key is cleared, so the next
      // pass with occluders recomputes.
      if (occluders.Count == 0)
      {
        _occlusionKey = null;
        foreach (EvalDot dot in Model.EvaluationDots) dot.Occluded = false;
        return;
      }

      // Captures the viewport, its projection, the results version, the occluder count, the
      // display filters and the selection. When all of these match the previous pass, the stored
      // Occluded flags are kept.
      var key = (vp.Id, vp.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen),
                 vp.Size, Model.Session.ResultsVersion, occluders.Count, Model.CurrentProfile.DotMode,
                 Model.CurrentProfile.ShowGoodEdges, (Model.CurrentProfile.ShowFiltered, Model.CurrentDotIndices.Count,
                                                      Model.CurrentDotIndices.Sum()));
      if (key.Equals(_occlusionKey)) return;
      _occlusionKey = key;

      bool perspective = vp.IsParallelProjection == false;
      Vector3d camZ = vp.CameraZ;
      Point3d camLoc = vp.CameraLocation;
      // Bounds ray length by the occluder extent. For example, a union diagonal of 10 gives 41;
      // with no valid union, 1e6 is used.
      double maxRay = occluderUnion.IsValid ? occluderUnion.Diagonal.Length * 4 + 1 : 1e6;
      var exempt = new HashSet<int>(Model.CurrentDotIndices);
      Transform worldToScreen = vp.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
      Size vpSize = vp.Size;

      foreach (EvalDot dot in Model.EvaluationDots)
      {
        Point3d pt = dot.Position;

        // Dots that are filtered out, selected or off screen are marked unoccluded without being
        // ray-tested.
        if (!dot.UIDot.DetermineDotVisibility() || exempt.Contains(dot.id)
                                                || !IsOnScreen(pt, worldToScreen, vpSize, camLoc, camZ, perspective))
        {
          dot.Occluded = false;
          continue;
        }

        Point3d origin;
        Vector3d dir;
        double maxT;
        // In parallel projection the ray starts maxRay in front of the dot along the view
        // direction and reaches the dot at t = maxRay. In perspective it starts at the eye and
        // reaches the dot at its distance.
        if (!perspective)
        {
          dir = -camZ;
          dir.Unitize();
          origin = pt - dir * maxRay;
          maxT = maxRay;
        }
        else
        {
          dir = pt - camLoc;
          maxT = dir.Length;
          if (maxT < RhinoMath.ZeroTolerance) { dot.Occluded = false; continue; }
          dir.Unitize();
          origin = camLoc;
        }
        // Two screen pixels expressed in world units; for example, 50 pixels per unit gives 0.04.
        // This stops the surface the dot lies on from counting as its own occluder.
        double occlusionTolerance = vp.GetWorldToScreenScale(pt, out double pixelsPerUnit) && pixelsPerUnit > 0
          ? 2.0 / pixelsPerUnit
          : maxT * 1e-3;

        var ray = new Ray3d(origin, dir);
        double nearest = double.MaxValue;
        for (int k = 0; k < occluders.Count; k++)
        {
          // Meshes are skipped cheaply when the ray misses their box within the nearest hit found
          // so far or within the dot's distance.
          if (!RayHitsBox(origin, dir, occluderBoxes[k], Math.Min(nearest, maxT))) continue;
          // Only non-negative ray parameters count as hits; a negative result means a miss.
          double tt = Rhino.Geometry.Intersect.Intersection.MeshRay(occluders[k], ray);
          if (tt >= 0 && tt < nearest) nearest = tt;
        }
        // For example, with maxT 20 and tolerance 0.04, a hit at 19.9 occludes the dot but a hit
        // at 19.97 does not.
        dot.Occluded = nearest < (maxT - occlusionTolerance);
      }
    }

    /// <summary>
    /// Slab test clipped to t in [0, maxT]. The inflate acts on a local copy of the box and keeps
    /// flat boxes of planar meshes hittable. For example, origin 0 and direction +X against a box
    /// spanning x 2..3 gives t in [2, 3]: true for maxT 5, false for maxT 1.5.
    /// </summary>
    private static bool RayHitsBox(Point3d origin, Vector3d dir, BoundingBox box, double maxT)
    {
      box.Inflate(box.Diagonal.Length * 1e-9 + RhinoMath.ZeroTolerance);
      double t0 = 0, t1 = maxT;
      for (int axis = 0; axis < 3; axis++)
      {
        double o = origin[axis], d = dir[axis], min = box.Min[axis], max = box.Max[axis];
        // A ray parallel to an axis hits the box only if its origin already lies within that
        // axis's slab.
        if (Math.Abs(d) < 1e-15)
        {
          if (o < min || o > max) return false;
        }
        else
        {
          double ta = (min - o) / d, tb = (max - o) / d;
          if (ta > tb) { double s = ta; ta = tb; tb = s; }
          if (ta > t0) t0 = ta;
          if (tb < t1) t1 = tb;
          if (t0 > t1) return false;
        }
      }
      return true;
    }

    /// <summary>
    /// Screen bounds are inclusive pixel coordinates of the viewport size; the depth test is
    /// applied only in perspective.
    /// </summary>
    private static bool IsOnScreen(Point3d p, Transform worldToScreen, Size size, Point3d camLoc, Vector3d camZ,
                                   bool perspective)
    {
      if (perspective && Vector3d.Multiply(p - camLoc, camZ) >= 0) return false; // behind the eye
      Point3d sp = worldToScreen * p;
      return sp.X >= 0 && sp.X <= size.Width && sp.Y >= 0 && sp.Y <= size.Height;
    }
  }
}
