/*
 * Supplies a point getter that, while the user picks a placement point, draws a closed preview
 * outline. The outline is made by translating a fixed set of corner points so that an anchor on
 * the clip plane follows the cursor. The file also holds a plain settings object that is filled
 * from stored settings and edited by either the dialog or the command-line option loop.
 */
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using Result = Rhino.Commands.Result;

namespace Commands.Commands.Developer;

/// <summary>Dynamic-drawing rectangle from the clip plane's section corners (custom rubber band).</summary>
internal sealed class SectionRectangleGetPoint : GetPoint
{
    readonly Plane _clipPlane;
    /// <summary>
    /// Corner points from the caller, kept as given; the preview only translates them and never
    /// rotates or scales them.
    /// </summary>
    readonly Point3d[] _baseCorners;
    /// <summary>
    /// The caller's reference point projected onto the clip plane; each preview translation is
    /// measured from here to the cursor.
    /// </summary>
    readonly Point3d _referenceOnClipPlane;

    public SectionRectangleGetPoint(Plane clipPlane, Point3d[] baseCorners, Point3d referencePoint)
    {
        _clipPlane = clipPlane;
        _baseCorners = baseCorners ?? Array.Empty<Point3d>();
        // An unset reference point falls back to the plane origin, so the anchor always lies on
        // the clip plane.
        _referenceOnClipPlane = _clipPlane.ClosestPoint(referencePoint.IsValid ? referencePoint : _clipPlane.Origin);
    }
    Point3d[] ComputePreviewCorners(Point3d placement)
    {
        // Fewer than two corners cannot form an outline; the empty result makes OnDynamicDraw skip
        // drawing.
        if (_baseCorners.Length < 2)
            return Array.Empty<Point3d>();
        // One shared translation keeps the outline's shape and size. For example, anchor (0,0,0)
        // and cursor (5,2,0) move every corner by (5,2,0).
        var xform = Transform.Translation(placement - _referenceOnClipPlane);        
        var pts = new Point3d[_baseCorners.Length];
        for (int i = 0; i < _baseCorners.Length; i++)
        {
            var p = _baseCorners[i];
            p.Transform(xform);
            pts[i] = p;
        }
        return pts;
    }

    protected override void OnDynamicDraw(GetPointDrawEventArgs e)
    {
        var pts = ComputePreviewCorners(e.CurrentPoint);
        if (pts.Length > 1)
        {
            var poly = new Polyline(pts);
            // Close the outline only when the last corner does not already repeat the first, so no
            // zero-length closing segment is added.
            if (!poly[0].EpsilonEquals(poly[poly.Count - 1], Rhino.RhinoMath.ZeroTolerance))
                poly.Add(poly[0]);

            var col = Rhino.ApplicationSettings.AppearanceSettings.TrackingColor;
            e.Display.DrawPolyline(poly, col, 1);
        }
        base.OnDynamicDraw(e);
    }
}

/// <summary>
/// Clipping Drawing With Dailog, Shared modal data for section dialog and SectionRectangle CLI options.
/// </summary>
public class SectionDialogData
{
    public bool InPlace { get; set; }
    public bool AutoUpdate { get; set; } 
    /// <summary>
    /// Index of the object-properties choice; the command-line list offers 0 to 2, and the command
    /// refuses 2 when a plane affects worksession content.
    /// </summary>
    public int ObjectProperties { get; set; }
    public bool CreateSectionHatch { get; set; }
    public bool CreateSectionSurface { get; set; }

    public bool AddBackground { get; set; }
    public bool BackgroundTangents { get; set; }
    public bool BackgroundHidden { get; set; }
    public bool BackgroundSceneSilhouette { get; set; }
    public bool ShowLabel { get; set; }
    public bool OutputToCommon { get; set; }
    /// <summary>
    /// Index into the label style list, which the command line orders as Dot (0), Text (1).
    /// </summary>
    public int LabelType { get; set; }
    public bool AddAnnotations { get; set; }
    /// <summary>
    /// Unset means the user picked no reference point; each section then uses its own corner
    /// bounding box center.
    /// </summary>
    public Point3d ReferencePoint { get; set; } = Point3d.Unset;

    /// <summary>
    /// Projection type of clipping rectangle:
    /// 0 = Parallel and Reflected, 1 = Parallel, 2 = Perspective, 3 = Reflected.
    /// </summary>
    public int Projection { get; set; } = 1;

    /// <summary>
    /// Annotation type flags to apply when auto-generating annotations:
    /// 1 = Dimension, 2 = Text, 4 = Dot, 8 = Leader.
    /// </summary>
    public int AnnotationTypes { get; set; } = 15;
}
