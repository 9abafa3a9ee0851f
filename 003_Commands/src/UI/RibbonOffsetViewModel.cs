/*
 * Holds the ribbon offset settings and rebuilds the offset curve, cross sections and ribbon breps
 * from them. A caller sets Document, InputCurve, OffsetSideLocation and DirectionVector3D, then
 * calls CreateRibbonOffset. After that, each geometric setter's Update rebuilds only while an
 * offset curve exists. Slashes accumulate as sorted parameters on the input curve, and each
 * becomes an inner cross section. The preview conduit is reset on every build that gets an offset
 * curve and is refilled only when ShowPreview is true.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.UI;

/// <summary>
/// The settings of the ribbon offset dialog and what they build: the input curve offset toward the
/// picked side in the plane normal to the direction, optionally rebuilt or refitted, the ribbon
/// surface swept between the two curves, and the cross sections at the ends and at added slashes.
/// </summary>
public class RibbonOffsetViewModel : ViewModel
{
    double m_offset_distance = 1;
    double m_blend_radius = 1;
    bool m_do_not_rebuild = true;
    bool m_rebuild_curve;
    bool m_refit_curve;
    double m_control_point_count = 5;
    double m_refit_value = 0.01;
    int m_ribbon_generation_index = 1;
    bool? m_simple_cross_sections = false;
    bool? m_show_preview = true;
    bool? m_export_cross_sections = false;
    bool? m_export_segments = false;
    /// <summary>
    /// Parameters on InputCurve, kept ascending so their cross sections fall in order between the
    /// start and end sections.
    /// </summary>
    readonly List<double> m_slashes = new();

    public RhinoDoc Document { get; set; }
    public Curve InputCurve { get; set; }
    public Point3d OffsetSideLocation { get; set; }
    public Vector3d DirectionVector3D { get; set; }

    public Curve OffsetCurve { get; private set; }
    public Brep[] Ribbons { get; private set; }
    public Curve[] CrossSections { get; private set; }
    public DrawOffsetPreview DrawOffsetPreviewConduit { get; } = new DrawOffsetPreview();

    /// <summary>
    /// Each setter rebuilds only when SetProperty reports a real change, so assigning the current
    /// value does no geometry work.
    /// </summary>
    public double OffsetDistance { get => m_offset_distance; set { if (SetProperty(value, ref m_offset_distance)) Update(); } }
    public double BlendRadius { get => m_blend_radius; set { if (SetProperty(value, ref m_blend_radius)) Update(); } }
    public bool DoNotRebuild { get => m_do_not_rebuild; set { if (SetProperty(value, ref m_do_not_rebuild)) Update(); } }
    public bool RebuildCurve { get => m_rebuild_curve; set { if (SetProperty(value, ref m_rebuild_curve)) Update(); } }
    public bool RefitCurve { get => m_refit_curve; set { if (SetProperty(value, ref m_refit_curve)) Update(); } }
    public double ControlPointCount { get => m_control_point_count; set { if (SetProperty(value, ref m_control_point_count)) Update(); } }
    public double RefitValue { get => m_refit_value; set { if (SetProperty(value, ref m_refit_value)) Update(); } }
    /// <summary>
    /// A change also notifies the two enable flags, which are derived from this index and have no
    /// setters of their own.
    /// </summary>
    public int RibbonGenerationIndex
    {
        get => m_ribbon_generation_index;
        set
        {
            if (!SetProperty(value, ref m_ribbon_generation_index)) return;
            OnPropertyChanged(nameof(EnableAddSlashButton));
            OnPropertyChanged(nameof(EnableAlignCrossSections));
            Update();
        }
    }
    /// <summary>Slashes and aligned cross sections only mean something while a ribbon is made.</summary>
    public bool EnableAddSlashButton => RibbonGenerationIndex > 0;
    public bool EnableAlignCrossSections => RibbonGenerationIndex > 0;
    public bool? SimpleCrossSections { get => m_simple_cross_sections; set { if (SetProperty(value, ref m_simple_cross_sections)) Update(); } }
    public bool? ShowPreview { get => m_show_preview; set { if (SetProperty(value, ref m_show_preview)) Update(); } }
    /// <summary>
    /// The export flags are only stored; changing them triggers no rebuild.
    /// </summary>
    public bool? ExportCrossSections { get => m_export_cross_sections; set => SetProperty(value, ref m_export_cross_sections); }
    public bool? ExportSegments { get => m_export_segments; set => SetProperty(value, ref m_export_segments); }

    /// <summary>
    /// Falls back to 0.001 when no document is set.
    /// </summary>
    double Tolerance => Document?.ModelAbsoluteTolerance ?? 0.001;

    /// <summary>
    /// Before the first successful build, or after one that produced no offset curve, setting
    /// changes build nothing.
    /// </summary>
    void Update()
    {
        if (OffsetCurve != null)
            CreateRibbonOffset();
    }

    /// <summary>Builds the offset curve, the ribbon and the cross sections, and shows the preview.</summary>
    public void CreateRibbonOffset()
    {
        // Results are cleared first, so a build that stops early leaves no geometry from the
        // previous settings.
        OffsetCurve = null;
        Ribbons = null;
        CrossSections = null;
        if (InputCurve == null) return;

        var normal = DirectionVector3D;
        // A zero direction cannot be unitized, so world Z is used and the offset plane is still
        // valid.
        if (!normal.Unitize()) normal = Vector3d.ZAxis;
        var plane = new Plane(InputCurve.PointAtStart, normal);
        var offsets = InputCurve.Offset(plane, OffsetDistance, Tolerance, CurveOffsetCornerStyle.Sharp);
        // Offsets by plus and minus the distance in the plane through the curve start; Nearer then
        // picks one side.
        var flipped = InputCurve.Offset(plane, -OffsetDistance, Tolerance, CurveOffsetCornerStyle.Sharp);
        // Of the two sides, the one nearer the picked location is kept.
        var offset = Nearer(offsets, flipped);
        // When neither side could be offset, the build stops with all results null.
        if (offset == null) return;

        if (RebuildCurve)
        {
            // Uses at least 5 points; for example ControlPointCount 7.9 truncates to 7, and 3
            // becomes 5. For 5 points the samples fall at 0, 0.25, 0.5, 0.75 and 1 of the domain,
            // and a degree-3 curve goes through them. If Create returns null, the unrebuilt offset
            // is kept.
            var count = System.Math.Max(5, (int)ControlPointCount);
            var domain = offset.Domain;
            var points = Enumerable.Range(0, count).Select(i => offset.PointAt(domain.ParameterAt(i / (double)(count - 1)))).ToArray();
            offset = NurbsCurve.Create(offset.IsClosed, 3, points) ?? offset;
        }
        else if (RefitCurve)
        {
            // Used only when RebuildCurve is off. The fit tolerance is never below
            // RhinoMath.ZeroTolerance, the angle tolerance is 1 degree, and a failed fit keeps the
            // unfitted offset.
            offset = offset.Fit(3, System.Math.Max(RefitValue, RhinoMath.ZeroTolerance), RhinoMath.ToRadians(1)) ?? offset;
        }
        OffsetCurve = offset;

        // The end sections join matching ends of the input curve and the offset curve.
        var sections = new List<Curve>
        {
            new LineCurve(InputCurve.PointAtStart, OffsetCurve.PointAtStart),
            new LineCurve(InputCurve.PointAtEnd, OffsetCurve.PointAtEnd)
        };
        foreach (var t in m_slashes)
        {
            var a = InputCurve.PointAt(t);
            // Each slash joins to the nearest point on the offset curve. Inserting before the last
            // element keeps the end section last, and because m_slashes is sorted the inner
            // sections stay in order.
            if (OffsetCurve.ClosestPoint(a, out double s))
                sections.Insert(sections.Count - 1, new LineCurve(a, OffsetCurve.PointAt(s)));
        }
        CrossSections = sections.ToArray();

        // Index 0 builds curves and sections only, and Ribbons stays null.
        if (RibbonGenerationIndex > 0)
            Ribbons = Brep.CreateFromSweep(InputCurve, OffsetCurve, CrossSections, false, Tolerance);

        DrawOffsetPreviewConduit.Reset();
        // ShowPreview is nullable, and only true turns drawing on; null or false leaves the
        // conduit reset.
        if (ShowPreview == true)
        {
            DrawOffsetPreviewConduit.DrawCurve = OffsetCurve;
            DrawOffsetPreviewConduit.DrawBreps = Ribbons;
            DrawOffsetPreviewConduit.DrawCrossSections = CrossSections;
            DrawOffsetPreviewConduit.Enabled = true;
        }
        Document?.Views.Redraw();
    }

    /// <summary>
    /// Uses the first curve of each offset result. If one side failed it returns the other, or null
    /// when both failed. Otherwise it keeps the curve whose closest point lies nearer
    /// OffsetSideLocation, and a tie keeps a, the positive-distance side.
    /// </summary>
    Curve Nearer(Curve[] a, Curve[] b)
    {
        var ca = a?.FirstOrDefault();
        var cb = b?.FirstOrDefault();
        if (ca == null || cb == null) return ca ?? cb;
        ca.ClosestPoint(OffsetSideLocation, out double ta);
        cb.ClosestPoint(OffsetSideLocation, out double tb);
        return ca.PointAt(ta).DistanceTo(OffsetSideLocation) <= cb.PointAt(tb).DistanceTo(OffsetSideLocation) ? ca : cb;
    }

    /// <summary>Picks a point on the input curve; a cross section from there to the offset is added.</summary>
    public void AddSlashClick()
    {
        // Without an input curve there is nothing to pick on.
        if (InputCurve == null) return;
        var gp = new Rhino.Input.Custom.GetPoint();
        gp.SetCommandPrompt(Localization.LocalizeString("Point on curve for slash", 2504));
        gp.Constrain(InputCurve, false);
        if (gp.Get() != Rhino.Input.GetResult.Point) return;
        // The picked point is stored as a parameter on the input curve, and the whole build reruns
        // so the new section, and the ribbon if one is made, appear.
        if (!InputCurve.ClosestPoint(gp.Point(), out double t)) return;
        m_slashes.Add(t);
        m_slashes.Sort();
        CreateRibbonOffset();
    }
}
