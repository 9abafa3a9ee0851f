/*
 * Holds preview geometry that other code assigns, and draws part of it in Rhino viewports as a
 * display conduit. While the conduit is enabled, the assigned curve, breps and cross sections are
 * drawn after scene objects, and the view's bounding box grows to fit the main curve. Reset
 * forgets every reference and turns drawing off; DisposePreviewObjects disposes the geometry
 * first.
 */
using System.Collections.Generic;
using System;
using Eto.Drawing;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.UI;

public class DrawOffsetPreview : DisplayConduit
{
    /// <summary>
    /// Setters are public and getters private, so callers hand geometry in and only this conduit
    /// reads it back.
    /// </summary>
    public Curve[] DrawSegments { private get; set; }
    public Curve DrawCurve { private get; set; }
    public Brep[] DrawBreps { private get; set; }
    public Curve[] DrawCrossSections { private get; set; }
    Point3d[] DrawPoints { get; set; }
    public List<TextDot> Dots { get; } = new();
    private readonly Random m_rnd = new();
    public List<Curve> DrawSweepCrossSections { get; set; } = new();

    /// <summary>
    /// Drops references and clears the lists without calling Dispose, then disables the conduit so
    /// no preview is drawn.
    /// </summary>
    public void Reset()
    {
        Dots.Clear();
        DrawSegments = null;
        DrawCurve = null;
        DrawBreps = null;
        DrawCrossSections = null;
        DrawPoints = null;
        Enabled = false;
        
        DrawSweepCrossSections.Clear();
    }

    /// <summary>
    /// Disposes every held curve and brep before dropping it, so nothing passed in may be used
    /// after this call.
    /// </summary>
    public void DisposePreviewObjects()
    {
        if (DrawSegments?.Length > 0)
        {
            foreach (var seg in DrawSegments)
                seg.Dispose();

            DrawSegments = null;
        }

        if (DrawCurve != null)
        {
            DrawCurve.Dispose();
            DrawCurve = null;
        }

        if (DrawBreps?.Length > 0)
        {
            foreach (var brep in DrawBreps)
                brep.Dispose();

            DrawBreps = null;
        }

        if (DrawCrossSections?.Length > 0)
        {
            foreach (var crossSection in DrawCrossSections)
                crossSection.Dispose();

            DrawCrossSections = null;
        }

        // Points are value types with nothing to dispose, so the array is only released.
        if (DrawPoints?.Length > 0)
        {
            DrawPoints = null;
        }

        Enabled = false;
        
        if (DrawSweepCrossSections?.Count > 0)
        {
            foreach (var dragSweepCrossSection in DrawSweepCrossSections)
                dragSweepCrossSection.Dispose();
            
            DrawSweepCrossSections.Clear();
        }
    }

    /// <summary>
    /// Only DrawCurve widens the box, using its tight bounding box; a missing curve or an invalid
    /// box adds nothing.
    /// </summary>
    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
        base.CalculateBoundingBox(e);

        if (DrawCurve == null) return;

        var bbox = DrawCurve.GetBoundingBox(true);

        if (bbox.IsValid)
            e.IncludeBoundingBox(bbox);
    }

    /// <summary>
    /// Breps are drawn as wires in the viewport's object colour and edge thickness, the main curve
    /// in the current layer colour, and both cross-section sets in the tracking colour. Any
    /// exception is written to the command line instead of escaping the draw pass.
    /// </summary>
    protected override void PostDrawObjects(DrawEventArgs e)
    {
        try
        {
            base.PostDrawObjects(e);

            if (DrawBreps != null)
            {
                foreach (var brep in DrawBreps)
                    e.Display.DrawBrepWires(brep, e.Viewport.DisplayMode.DisplayAttributes.ObjectColor, e.Viewport.DisplayMode.DisplayAttributes.SurfaceEdgeThickness);
            }
            
            // Zero-length curves are skipped here and in both cross-section loops.
            if (DrawCurve != null && DrawCurve.GetLength() > 0)
                e.Display.DrawCurve(DrawCurve, e.RhinoDoc.Layers.CurrentLayer.Color);

            if (DrawCrossSections != null)
            {
                foreach (var crossSection in DrawCrossSections)
                {
                    if (crossSection.GetLength() > 0)
                        e.Display.DrawCurve(crossSection, Rhino.ApplicationSettings.AppearanceSettings.TrackingColor);
                }
            }
            
            if (DrawSweepCrossSections != null)
            {
                foreach (var crossSection in DrawSweepCrossSections)
                {
                    if (crossSection.GetLength() > 0)
                        e.Display.DrawCurve(crossSection, Rhino.ApplicationSettings.AppearanceSettings.TrackingColor);
                }
            }
        }
        catch (Exception ex)
        {
            RhinoApp.WriteLine(ex.Message);
        }
    }
}
