// Stand-in for the host's clipping drawing: the 2-D drawing a clipping plane makes of the objects it clips (section
// curves, points, surfaces and hatches where the objects cross the plane, the background edges seen behind it through
// the stand-in's hidden-line drawing, and the annotations behind it laid onto it), each piece with its attributes; and
// the slices of objects by a plane.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using Rhino.DocObjects;
using Rhino.Geometry.Intersect;

namespace Rhino.Geometry
{
  public sealed class ClippingDrawing : IDisposable
  {
    public const string SectionCurvesRole = "Section Curves";
    public const string SectionPointsRole = "Section Points";
    public const string SectionSurfacesRole = "Section Surfaces";
    public const string SectionHatchesRole = "Section Hatches";
    public const string VisibleRole = "Visible";
    public const string HiddenRole = "Hidden";
    public const string ReflectedVisibleRole = "Reflected Visible";
    public const string ReflectedHiddenRole = "Reflected Hidden";
    public const string AnnotationsRole = "Annotations";

    static readonly Color HiddenColor = Color.FromArgb(120, 120, 120);

    Plane m_plane;
    readonly List<ClippingDrawingCurve> m_curves = new List<ClippingDrawingCurve>();
    readonly List<ClippingDrawingPoint> m_points = new List<ClippingDrawingPoint>();
    readonly List<ClippingDrawingSurface> m_surfaces = new List<ClippingDrawingSurface>();
    readonly List<ClippingDrawingHatch> m_hatches = new List<ClippingDrawingHatch>();
    readonly List<ClippingDrawingAnnotation> m_annotations = new List<ClippingDrawingAnnotation>();

    ClippingDrawing() { }

    public ClippingDrawingCurve[] Curves => m_curves.ToArray();
    public ClippingDrawingPoint[] Points => m_points.ToArray();
    public ClippingDrawingSurface[] Surfaces => m_surfaces.ToArray();
    public ClippingDrawingHatch[] Hatches => m_hatches.ToArray();
    public ClippingDrawingAnnotation[] Annotations => m_annotations.ToArray();

    IEnumerable<ClippingDrawingItem> Items => m_curves.Cast<ClippingDrawingItem>().Concat(m_points).Concat(m_surfaces).Concat(m_hatches).Concat(m_annotations);

    /// <summary>From the clipping plane's coordinates to the drawing's: the plane onto the world XY plane.</summary>
    public Transform SectionToDrawingXform() { return Transform.PlaneToPlane(m_plane, Plane.WorldXY); }

    /// <summary>The box round the section pieces.</summary>
    public BoundingBox SectionBoundingBox => Union(Items.Where(i => i.Role.StartsWith("Section", StringComparison.Ordinal)));

    /// <summary>The box round the drawing; the hidden pieces count only when asked.</summary>
    public BoundingBox GetBoundingBox(bool includeHidden) { return Union(Items.Where(i => includeHidden || !IsHidden(i.Role))); }

    static BoundingBox Union(IEnumerable<ClippingDrawingItem> items)
    {
      var box = BoundingBox.Empty;
      foreach (var item in items) box.Union(item.GetBoundingBox());
      return box;
    }

    static bool IsHidden(string role) => role != null && role.Contains(HiddenRole);
    static bool IsSection(string role) => role != null && role.StartsWith("Section", StringComparison.Ordinal);

    public void Dispose() { }

    public static ClippingDrawing Create(ClippingDrawingInputs inputs, ClippingPlaneSurface clippingPlane, SectionStyle clippingPlaneStyle, ClippingDrawingParameters parameters,
      double tolerance, double angleToleranceRadians, UnitSystem unitSystem)
    {
      return Create(inputs, clippingPlane, clippingPlaneStyle, parameters, tolerance, angleToleranceRadians, unitSystem, null, CancellationToken.None);
    }

    /// <summary>
    /// Makes the drawing; null when there is no plane, no input or it was cancelled. The background is a parallel
    /// projection also where a perspective one is asked for (the stand-in's hidden-line drawing is parallel only), and
    /// nothing is hidden behind other objects, so no hidden, tangent or silhouette curves are made.
    /// </summary>
    public static ClippingDrawing Create(ClippingDrawingInputs inputs, ClippingPlaneSurface clippingPlane, SectionStyle clippingPlaneStyle, ClippingDrawingParameters parameters,
      double tolerance, double angleToleranceRadians, UnitSystem unitSystem, IProgress<double> progress, CancellationToken cancelToken)
    {
      if (inputs == null || clippingPlane == null || !clippingPlane.IsValid) return null;
      parameters = parameters ?? new ClippingDrawingParameters();
      var plane = clippingPlane.Plane;
      var drawing = new ClippingDrawing { m_plane = plane };

      ObjectAttributes AttributesFor(int index, string role)
      {
        var a = new ObjectAttributes();
        ComputeAttributes(inputs, index, role, clippingPlaneStyle, parameters, unitSystem, a);
        return a;
      }

      for (int i = 0; i < inputs.Count; i++)
      {
        if (cancelToken.IsCancellationRequested) return null;
        progress?.Report(0.5 * i / inputs.Count);
        var record = inputs.RecordAt(i);
        var placed = record.Geometry.Duplicate();
        if (!record.Xform.IsIdentity && !placed.Transform(record.Xform)) continue;

        if (placed is TextDot || placed is AnnotationBase)
        {
          if (!parameters.Annotations) continue;
          // Annotations behind the plane (within its depth, when set) are laid onto it.
          var box = placed.GetBoundingBox(true);
          double depth = plane.DistanceTo(box.Center);
          if (depth > tolerance || (clippingPlane.PlaneDepthEnabled && depth < -clippingPlane.PlaneDepth - tolerance)) continue;
          placed.Transform(Transform.Translation(-plane.ZAxis * depth));
          drawing.m_annotations.Add(new ClippingDrawingAnnotation(placed, AttributesFor(i, AnnotationsRole), i, AnnotationsRole));
          continue;
        }

        AddSections(drawing, placed, i, plane, tolerance, record.SectionStyle ?? clippingPlaneStyle, parameters, AttributesFor);
      }

      if (parameters.Background)
      {
        if (parameters.Projection != ClippingDrawingProjection.Reflected)
          AddBackground(drawing, inputs, clippingPlane, plane, false, tolerance, AttributesFor, cancelToken);
        if (parameters.Projection == ClippingDrawingProjection.Reflected || parameters.Projection == ClippingDrawingProjection.ParallelAndReflected)
          AddBackground(drawing, inputs, clippingPlane, plane, true, tolerance, AttributesFor, cancelToken);
        if (cancelToken.IsCancellationRequested) return null;
      }
      progress?.Report(1.0);
      return drawing;
    }

    static void AddSections(ClippingDrawing drawing, GeometryBase placed, int index, Plane plane, double tolerance, SectionStyle style, ClippingDrawingParameters parameters, Func<int, string, ObjectAttributes> attributesFor)
    {
      Curve[] curves = null;
      Point3d[] points = null;
      bool solid = false;
      switch (placed)
      {
        case Curve curve:
          points = Intersection.CurvePlane(curve, plane, tolerance)?.Select(x => x.PointA).ToArray();
          break;
        case Mesh mesh:
          curves = Intersection.MeshPlane(mesh, null, plane, tolerance)?.Select(p => (Curve)new PolylineCurve(p)).ToArray();
          solid = mesh.IsSolid;
          break;
        default:
          var brep = placed as Brep ?? (placed as Extrusion)?.ToBrep() ?? (placed as Surface)?.ToBrep();
          if (brep != null && Intersection.BrepPlane(brep, plane, tolerance, out var cut, out var cutPoints))
          {
            curves = cut;
            points = cutPoints;
            solid = brep.IsSolid;
          }
          break;
      }

      foreach (var p in points ?? new Point3d[0])
        drawing.m_points.Add(new ClippingDrawingPoint(p, attributesFor(index, SectionPointsRole), index, SectionPointsRole));
      if (curves == null || curves.Length == 0) return;

      curves = Curve.JoinCurves(curves, tolerance);
      foreach (var c in curves)
        drawing.m_curves.Add(new ClippingDrawingCurve(c, attributesFor(index, SectionCurvesRole), index, SectionCurvesRole));

      // Surfaces and hatches fill the closed section curves of solids (hatches also of the closed curves of open
      // objects, when the style fills closed curves).
      var closed = curves.Where(c => c.IsClosed).ToArray();
      if (closed.Length == 0) return;
      if (parameters.SectionSurfaces && solid)
        foreach (var brep in Brep.CreatePlanarBreps(closed, tolerance) ?? new Brep[0])
          drawing.m_surfaces.Add(new ClippingDrawingSurface(brep, attributesFor(index, SectionSurfacesRole), index, SectionSurfacesRole));
      if (parameters.SectionHatches && style != null && style.HatchIndex >= 0 && (solid || style.SectionFillRule == ObjectSectionFillRule.ClosedCurves))
        foreach (var hatch in Hatch.Create(closed, style.HatchIndex, style.HatchRotationRadians, style.HatchScale, tolerance) ?? new Hatch[0])
          drawing.m_hatches.Add(new ClippingDrawingHatch(hatch, attributesFor(index, SectionHatchesRole), index, SectionHatchesRole));
    }

    static void AddBackground(ClippingDrawing drawing, ClippingDrawingInputs inputs, ClippingPlaneSurface clippingPlane, Plane plane, bool reflected, double tolerance,
      Func<int, string, ObjectAttributes> attributesFor, CancellationToken cancelToken)
    {
      // The view looks at the side the plane keeps (against its normal); the reflected view looks back at the side it
      // cuts away, as from below the plane.
      var view = plane;
      if (reflected) view.Flip();
      var box = BoundingBox.Empty;
      for (int i = 0; i < inputs.Count; i++)
      {
        var record = inputs.RecordAt(i);
        var b = record.Geometry.GetBoundingBox(true);
        b.Transform(record.Xform);
        box.Union(b);
      }
      if (!box.IsValid) return;
      double distance = box.Diagonal.Length + 1.0;

      var viewport = new ViewportInfo();
      viewport.ChangeToParallelProjection(true);
      viewport.SetCameraLocation(plane.Origin + view.ZAxis * distance);
      viewport.SetCameraDirection(-view.ZAxis);
      viewport.SetCameraUp(view.YAxis);
      viewport.TargetPoint = plane.Origin;

      var hld = new HiddenLineDrawingParameters { AbsoluteTolerance = tolerance, Flatten = true, IncludeHiddenCurves = true };
      if (!hld.SetViewport(viewport)) return;
      hld.AddClippingPlane(view);
      if (clippingPlane.PlaneDepthEnabled)
      {
        var far = view;
        far.Translate(-view.ZAxis * clippingPlane.PlaneDepth);
        far.Flip();
        hld.AddClippingPlane(far);
      }
      for (int i = 0; i < inputs.Count; i++)
      {
        var record = inputs.RecordAt(i);
        hld.AddGeometry(record.Geometry, record.Xform, i);
      }

      var result = HiddenLineDrawing.Compute(hld, true, null, cancelToken);
      if (result == null) return;
      result.WorldToHiddenLine.TryGetInverse(out var toWorld);
      foreach (var segment in result.Segments)
      {
        if (!(segment.ParentCurve?.SourceObject?.Tag is int index)) continue;
        bool visible = segment.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Visible;
        if (!visible && segment.SegmentVisibility != HiddenLineDrawingSegment.Visibility.Hidden) continue;
        string role = reflected ? (visible ? ReflectedVisibleRole : ReflectedHiddenRole) : (visible ? VisibleRole : HiddenRole);
        var curve = segment.CurveGeometry.DuplicateCurve();
        curve.Transform(toWorld);
        drawing.m_curves.Add(new ClippingDrawingCurve(curve, attributesFor(index, role), index, role));
      }
    }

    /// <summary>
    /// The attributes a piece of the given role, from the given input, gets in a drawing made with these settings:
    /// by layer for output layers, else the input object's (its layer kept for source layers); section pieces then
    /// take the colours and plot weight of the section style (the input's, else the clipping plane's), hidden ones grey.
    /// </summary>
    public static bool ComputeAttributes(ClippingDrawingInputs inputs, int inputIndex, string role, SectionStyle clippingPlaneStyle, ClippingDrawingParameters parameters,
      UnitSystem unitSystem, ObjectAttributes attributes)
    {
      var record = inputs?.RecordAt(inputIndex);
      if (record == null || attributes == null) return false;
      var source = parameters?.AttributesSource ?? ClippingDrawingAttributesSource.FromOutputLayers;
      if (source == ClippingDrawingAttributesSource.FromOutputLayers || record.Attributes == null)
      {
        attributes.ColorSource = ObjectColorSource.ColorFromLayer;
        attributes.LinetypeSource = ObjectLinetypeSource.LinetypeFromLayer;
        attributes.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromLayer;
        attributes.PlotColorSource = ObjectPlotColorSource.PlotColorFromLayer;
        return true;
      }

      var from = record.Attributes;
      attributes.ObjectColor = from.ObjectColor;
      attributes.ColorSource = from.ColorSource;
      attributes.LinetypeIndex = from.LinetypeIndex;
      attributes.LinetypeSource = from.LinetypeSource;
      attributes.PlotWeight = from.PlotWeight;
      attributes.PlotWeightSource = from.PlotWeightSource;
      attributes.PlotColor = from.PlotColor;
      attributes.PlotColorSource = from.PlotColorSource;
      if (source == ClippingDrawingAttributesSource.FromSourceLayers) attributes.LayerIndex = from.LayerIndex;

      var style = record.SectionStyle ?? clippingPlaneStyle;
      if (IsSection(role) && style != null)
      {
        bool hatch = role == SectionHatchesRole;
        var color = hatch ? style.HatchPatternColor : style.BoundaryColor;
        var print = hatch ? style.HatchPatternPrintColor : style.BoundaryPrintColor;
        var weight = hatch ? style.HatchPatternPlotWeightMillimeters : style.BoundaryPlotWeightMillimeters;
        if (color.A != 0) { attributes.ObjectColor = color; attributes.ColorSource = ObjectColorSource.ColorFromObject; }
        if (print.A != 0) { attributes.PlotColor = print; attributes.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject; }
        if (weight > 0) { attributes.PlotWeight = weight; attributes.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject; }
      }
      else if (IsHidden(role))
      {
        attributes.ObjectColor = HiddenColor;
        attributes.ColorSource = ObjectColorSource.ColorFromObject;
        attributes.PlotColor = HiddenColor;
        attributes.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject;
      }
      return true;
    }

    /// <summary>
    /// Slices the records by the plane. A slice of no thickness is the planar region inside the closed
    /// section loops of each record, and its open section curves (breps and extrusions through the
    /// host's plane intersection; curves give no slice);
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

        if (Intersection.BrepPlane(brep, plane, tolerance, out var curves, out _) && curves != null && curves.Length > 0)
        {
          // The closed section loops bound the planar slice (holes inside outer loops); open sections stay curves.
          curves = Curve.JoinCurves(curves, tolerance);
          var closed = curves.Where(c => c.IsClosed).ToArray();
          var pieces = new List<GeometryBase>(curves.Where(c => !c.IsClosed));
          if (closed.Length > 0) pieces.AddRange(Brep.CreatePlanarBreps(closed, tolerance) ?? new Brep[0]);
          foreach (var piece in pieces)
          {
            slices.Add(piece);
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
