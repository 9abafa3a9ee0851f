using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Collections;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Input;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.Input.Custom;
using Rhino.Display;
using Rhino.UI.AnnotationsUI;

namespace Commands.Commands
{
    [CommandStyle(Style.Hidden)]
    public class TextCommandV9_barebones : Rhino.Commands.Command
    {
        /// <summary>
        /// Marked hidden; it is reached by typing this English name.
        /// </summary>
        public override string EnglishName => "TestTextV9_barebones";
        /// <summary>
        /// Builds an empty text entity in the current dimension style and gives it to the dialog
        /// through the view model. After the dialog closes, the same instance is checked and added,
        /// so whatever the dialog left in it is what gets added. The dialog's result is returned as
        /// the command result.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var dimstyle = doc.DimStyles.Current;

            // With no runs, the entity starts with no text and uses the current dimension style.
            var text = TextEntity.CreateWithTextRuns(null, dimstyle);

            var model = new AnnotationTestDialogViewModel(text);

            var dialog = new AnnotationTestDialog(model);
            var result = dialog.ShowModal(Rhino.UI.RhinoEtoApp.MainWindow);

            // Empty or whitespace-only text is dropped even when the dialog reports Success, and
            // Success is still returned with nothing added.
            if (result == Result.Success && !string.IsNullOrWhiteSpace(text.PlainText))
            {
                doc.Objects.Add(text);
                doc.Views.Redraw();
            }
            return result;
        }
    }

    [CommandStyle(Style.Hidden)]
    public class TextEditCommandV9_barebones : Rhino.Commands.Command
    {
        public override string EnglishName => "TestTextEditV9_barebones";
        /// <summary>
        /// Picks one annotation, requires it to be a TextObject, passes its text geometry to the
        /// same dialog used for new text, and commits the object when the dialog succeeds.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var get = new TextGetObject();

            get.SetCommandPrompt(Localization.LocalizeString("Text to edit", 80));
            // The filter admits any annotation. The TextObject cast below rejects other kinds with
            // Failure rather than asking again.
            get.GeometryFilter = ObjectType.Annotation;
            var result = get.Get();
            // Only Cancel and Object are handled here. Any other GetResult falls through to
            // Failure at the end.
            switch (result)
            {
                case GetResult.Cancel:
                    return Result.Cancel;
                case GetResult.Object:
                    var objref = get.Object(0);
                    if (objref == null) return Result.Failure;

                    var textObject = objref.Object() as TextObject;
                    if (textObject == null) return Result.Failure;

                    var text = textObject.TextGeometry;
                    if (text == null) return Result.Failure;

                    // The view model gets this geometry. CommitChanges on the owning object is the
                    // step that writes edits back to the document.
                    var newText = textObject.TextGeometry!;

                    var model = new AnnotationTestDialogViewModel(newText);
                    var dialog = new AnnotationTestDialog(model);
                    var dialog_result = dialog.ShowModal(Rhino.UI.RhinoEtoApp.MainWindow);

                    if (dialog_result == Result.Success && !string.IsNullOrWhiteSpace(newText.PlainText))
                    {
                        // Skipped when the edited text is blank, so clearing all the text neither
                        // commits nor deletes the object.
                        textObject.CommitChanges();
                        doc.Views.Redraw();
                    }

                    // The dialog's result becomes the command result even when nothing was
                    // committed.
                    return dialog_result;
            }
            return Result.Failure;
        }
    }

    [CommandStyle(Style.Hidden)]
    public class TextEditCommandV9Lexical_barebones : Rhino.Commands.Command
    {
        public override string EnglishName => "TestTextEditV9Lexical_barebones";
        /// <summary>
        /// Runs the same steps, dialog and view model types as TestTextEditV9_barebones; only the
        /// command name differs.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var get = new TextGetObject();

            get.SetCommandPrompt(Localization.LocalizeString("Text to edit", 80));
            get.GeometryFilter = ObjectType.Annotation;
            var result = get.Get();
            switch (result)
            {
                case GetResult.Cancel:
                    return Result.Cancel;
                case GetResult.Object:
                    var objref = get.Object(0);
                    if (objref == null) return Result.Failure;

                    var textObject = objref.Object() as TextObject;
                    if (textObject == null) return Result.Failure;

                    var text = textObject.TextGeometry;
                    if (text == null) return Result.Failure;

                    var newText = textObject.TextGeometry!;

                    var model = new AnnotationTestDialogViewModel(newText);
                    var dialog = new AnnotationTestDialog(model);
                    var dialog_result = dialog.ShowModal(Rhino.UI.RhinoEtoApp.MainWindow);

                    if (dialog_result == Result.Success && !string.IsNullOrWhiteSpace(newText.PlainText))
                    {
                        textObject.CommitChanges();
                        doc.Views.Redraw();
                    }

                    return dialog_result;
            }
            return Result.Failure;
        }
    }

    [CommandStyle(Style.Hidden)]
    public class CreateTextFromRuns : Rhino.Commands.Command
    {
        public override string EnglishName => "TestCreateTextFromRuns";
        /// <summary>
        /// Assembles a text entity from hand-built runs (plain text, tab, line breaks and list
        /// markers) and adds it to the document.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Not wrapped, zero rectangle width and zero rotation, on the world XY plane. The
            // empty string is replaced by the runs set below.
            var text = TextEntity.Create("", Plane.WorldXY, doc.DimStyles.Current, false, 0, 0);

            var font = doc.DimStyles.Current.Font;
            // Height is read back from the new entity, so it follows the current dimension style.
            var textHeight = text.TextHeight;
            var fmtColor = System.Drawing.Color.Purple;

            // Factory for styled runs. Each gets the style's font, the entity's height, half that
            // height as the next size argument, purple colour and four false flags, and RunType is
            // set after construction.
            Func<string, TextRunType, TextRun> newRun = (string s, TextRunType t) =>
                    new TextRun(font, textHeight, textHeight / 2.0, fmtColor, false, false, false, false, s) { RunType = t };

            var list = new List<TextRun>();

            list.Add(newRun("first line", TextRunType.Text));
            // Structural runs are default-constructed with only a RunType, so they carry no font,
            // height or colour of their own.
            list.Add(new TextRun() { RunType = TextRunType.LineBreak });

            // The tab run has empty text; the text run that follows is the tabbed content.
            list.Add(newRun("", TextRunType.Tab));
            list.Add( newRun("tabbed line", TextRunType.Text));
            list.Add(new TextRun() { RunType = TextRunType.LineBreak });

            list.Add(newRun("third line", TextRunType.Text));
            list.Add(new TextRun() { RunType = TextRunType.LineBreak });

            // The list section is, in order: decrease indent, bullet-list marker, an item,
            // increase indent, break, numbered-list marker, break.
            list.Add(new TextRun() { RunType = TextRunType.DecreaseListIndent } );
            list.Add(new TextRun() { RunType = TextRunType.BulletList } );
            list.Add(newRun("list item 1", TextRunType.Text));
            list.Add(new TextRun() { RunType = TextRunType.IncreaseListIndent });
            list.Add(new TextRun() { RunType = TextRunType.LineBreak });
            list.Add(new TextRun() { RunType = TextRunType.NumberedList });
            list.Add(new TextRun() { RunType = TextRunType.LineBreak });

            // The runs are handed over in list order; that order is the layout.
            text.SetTextRuns(list);

            // No view redraw is requested here, unlike the dialog commands.
            doc.Objects.Add(text);

            return Result.Success;
        }


    }


    /// <summary>
    /// Point getter over a surface. On each mouse move it either previews iso-curves through the
    /// cursor (and their mirrors) or, with Ctrl held, finds the nearest of the supplied curves. The
    /// index of that curve is exposed through ClosestCurve.
    /// </summary>
    class GetInsertKnotSurfacePoint : GetPoint
    {
        /// <summary>
        /// Colour of the preview iso-curves drawn in OnDynamicDraw.
        /// </summary>
        public System.Drawing.Color _curveColor { get; set; }
        NurbsSurface m_ns;
        /// <summary>
        /// Four preview slots. Slots 0 and 2 hold the direction-0 iso-curve at v and its mirror;
        /// slots 1 and 3 hold the direction-1 iso-curve at u and its mirror.
        /// </summary>
        Curve[] m_c;
        private IList<Curve> m_curves;
        /// <summary>
        /// -1 means nothing is highlighted. Any other value also suppresses preview drawing.
        /// </summary>
        private int m_closestCurve;

        /// <summary>
        /// The delegates are called on each use, so option changes take effect during the pick.
        /// </summary>
        SurfaceRefittingCommandHelpers.GetBool m_symetricalFunc;
        SurfaceRefittingCommandHelpers.GetBool m_midpointsFunc;
        /// <summary>
        /// 0 or 1 previews one iso direction; 2 previews both. UpdateConstructionPoints reads the V
        /// knots for 0 and the U knots for any other value.
        /// </summary>
        int m_direction;

        /// <summary>
        /// A null surface makes UpdateConstructionPoints return without doing anything.
        /// </summary>
        public GetInsertKnotSurfacePoint(NurbsSurface ns, IList<Curve> curves, IList<double> knots,
                                        SurfaceRefittingCommandHelpers.GetBool symetricalFunc,
                                        SurfaceRefittingCommandHelpers.GetBool midpointsFunc,
                                        int direction, System.Drawing.Color color)
          {
            _curveColor = color;
            m_ns = ns;
            m_symetricalFunc = symetricalFunc;
            m_midpointsFunc = midpointsFunc;
            m_direction = direction;
            m_c = new Curve[4];
            m_closestCurve = -1;
            m_curves = curves;
          }

        /// <summary>
        /// Update construction points where new knots will be added
        /// </summary>
        public void UpdateConstructionPoints(IList<double> added_knots)
        {
            if (m_ns == null)
                return;
            // Points are cleared before the midpoints check, so turning midpoints off also removes
            // points shown earlier.
            ClearConstructionPoints();
            if (!MidpointsOn)
                return;
            // s_knots is the list being refined. other_knots supplies the parameter range across
            // it, where the points are placed.
            NurbsSurfaceKnotList s_knots = m_direction == 0 ? m_ns.KnotsV : m_ns.KnotsU;
            NurbsSurfaceKnotList other_knots = m_direction == 0 ? m_ns.KnotsU : m_ns.KnotsV;
            // get sorted list of old and new knots
            List<double> knots = new List<double>(s_knots);
            // Repeated values, from multiplicity or from added knots equal to existing ones, stay
            // in the list; the SqrtEpsilon test skips the zero-length spans they form.
            knots.AddRange(added_knots);
            knots.Sort();
            double prev = knots[0];
            for( int i=1; i<knots.Count; i++ )
            {
                double knot = knots[i];
                // For example, knots 0,0,0,1,1,1 plus an added 0.5 sort to 0,0,0,0.5,1,1,1. Only
                // the spans 0–0.5 and 0.5–1 pass, so midpoints 0.25 and 0.75 each give two points.
                if( Math.Abs(knot-prev) > Rhino.RhinoMath.SqrtEpsilon)
                {
                    // The first and last knots of the other direction bound its range, so each
                    // midpoint is placed on both opposite edges.
                    double other_min = other_knots[0];
                    double other_max = other_knots[other_knots.Count-1];
                    double s_middle = (prev + knot) * 0.5;
                    // PointAt takes (u, v), so the argument order swaps with m_direction.
                    var p = new Point3d(m_direction==0 ? m_ns.PointAt(other_min,s_middle) : m_ns.PointAt(s_middle,other_min));
                    AddConstructionPoint(p);
                    p = new Point3d(m_direction==0 ? m_ns.PointAt(other_max,s_middle) : m_ns.PointAt(s_middle,other_max));
                    AddConstructionPoint(p);
                }
                prev = knot;
            }
        }

        /// <summary>
        /// Measures in screen pixels, so "closest" matches what the user sees. Each curve is
        /// sampled about every 5% of its domain. Returns the index of the curve with the nearest
        /// sample, or -1 if the list is empty or every entry is null.
        /// </summary>
        protected int FindClosestKnot( RhinoViewport vp, Point3d pt)
        {
            Transform xform = vp.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
            double d = double.MaxValue;
            int ci = -1;
            Point3d ptscreen = xform * pt;
            for( int i=0; i<m_curves.Count; i++)
            {
                var curve = m_curves[i];
                if (curve == null)
                    continue;
                Interval interval = curve.Domain;
                for(double t = 0.0; t<=1.0; t+=0.05 )
                {
                    var p = curve.PointAt(interval.ParameterAt(t));
                    var s = xform * p;
                    double dist = s.DistanceTo(ptscreen);
                    if( dist<d)
                    {
                        d = dist;
                        ci = i;
                    }
                }
            }
            return ci;
        }

        protected override void OnMouseMove(GetPointMouseEventArgs e)
        {
            base.OnMouseMove(e);
            // Both are reset on every move so previews or a highlight from the last position or
            // mode do not persist.
            for (int i = 0; i < 4; i++) m_c[i] = null;
            m_closestCurve = -1;
            // if control key down, find closest curve to show highlighted; else compute new curves
            if (e.ControlKeyDown)
            {
                m_closestCurve = FindClosestKnot(e.Viewport, e.Point);
            }
            else
            {
                // Returns null when the point is not on a surface, which leaves no preview.
                Surface srf = this.PointOnSurface(out double u, out double v);
                if (srf != null)
                { // save curves to draw later
                    if (m_direction == 0 || m_direction == 2)
                    {
                        // Iso-curve at constant v, running along u.
                        m_c[0] = srf.IsoCurve(0, v);
                        if (SymetricalOn)
                        {
                            Interval domain = srf.Domain(1);
                            // Mirrors across the middle of the domain. For a domain of 2..10 and v
                            // = 3, the mirror is 10 − 3 + 2 = 9.
                            double v_mirror = domain.Max - v + domain.Min;
                            m_c[2] = srf.IsoCurve(0, v_mirror);
                        }
                    }
                    if (m_direction == 1 || m_direction == 2)
                    {
                        m_c[1] = srf.IsoCurve(1, u);

                        if (SymetricalOn)
                        {
                            Interval domain = srf.Domain(0);
                            double u_mirror = domain.Max - u + domain.Min;
                            m_c[3] = srf.IsoCurve(1, u_mirror);
                        }
                    }
                }
            }

        }

        protected override void OnDynamicDraw(GetPointDrawEventArgs e)
        {
            // While a curve is highlighted the previews are not drawn; that branch leaves m_c
            // empty anyway.
            if (m_closestCurve < 0)
            {
                for (int i = 0; i < 4; i++)
                {
                    if (m_c[i] != null)
                        e.Display.DrawCurve(m_c[i], _curveColor, e.Display.DisplayPipelineAttributes.CurveThickness);
                }
            }
            base.OnDynamicDraw(e);
        }

        /// <summary>
        /// Read by the caller to learn which curve Ctrl selected.
        /// </summary>
        public int ClosestCurve => m_closestCurve;

        /// <summary>
        /// A null delegate counts as off.
        /// </summary>
        bool SymetricalOn => m_symetricalFunc == null ? false : m_symetricalFunc();
        bool MidpointsOn => m_midpointsFunc == null ? false : m_midpointsFunc();
    }

/// <summary>
/// Overlay conduit that draws a list of curves, showing the one at the index returned by a callback
/// in the selection colour. When a surface is given and midpoints are on, it also draws a set of
/// points.
/// </summary>
class SurfaceKnotDraw : DisplayConduit {
  private IList<Curve> m_curves;
  private IList<Point3d> m_pts;
  int m_direction;
  System.Drawing.Color m_drawcolor;
  NurbsSurface m_ns;
  SurfaceRefittingCommandHelpers.GetBool m_midpointsFunc;
  /// <summary>
  /// Called on every draw, so the highlight follows whatever index it returns at that moment.
  /// </summary>
  SurfaceRefittingCommandHelpers.GetInt m_closestCurve;

  bool MidpointsOn => m_midpointsFunc == null ? false : m_midpointsFunc();

  /// <summary>
  /// Keeps the caller's list reference, so later changes to that list appear on the next draw.
  /// </summary>
  public void SetPoints(IList<Point3d> pts) { m_pts = pts; }

  /// <summary>
  /// Without ns, the points are never drawn.
  /// </summary>
  public SurfaceKnotDraw(SurfaceRefittingCommandHelpers.GetInt closestCurve, IList<Curve> curves, int direction, System.Drawing.Color drawcolor, 
                              SurfaceRefittingCommandHelpers.GetBool midpointsFunc, NurbsSurface ns = null) {
    m_curves = curves;
    m_direction = direction;
    m_drawcolor = drawcolor;
    m_ns = ns;
    m_midpointsFunc = midpointsFunc;
    m_closestCurve = closestCurve;
    m_pts = null;
  }
  protected override void DrawOverlay(DrawEventArgs e) {
    DisplayPipeline dp = e.Display;
    int thickness = dp.DisplayPipelineAttributes.CurveThickness;
    for( int i=0; i<m_curves.Count; i++ ) {
      if( m_curves[i] != null ) {
        // A callback result of -1, or any out-of-range index, matches no curve, so every curve is
        // drawn in the tracking colour.
        dp.DrawCurve(m_curves[i], (i==m_closestCurve())?
                      Rhino.ApplicationSettings.AppearanceSettings.SelectedObjectColor : 
                      Rhino.ApplicationSettings.AppearanceSettings.TrackingColor, thickness);
      }
    }
    // draw point display at midpoints of new knots
    if (m_ns != null && m_pts != null && MidpointsOn) {
      // Drawn as simple points of radius 5 in the feedback colour.
      for (int i = 0; i < m_pts.Count; i++) {
        dp.DrawPoint(m_pts[i], PointStyle.Simple, 5, Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor);
      }
    }
    // Base drawing runs after the curves and points.
    base.DrawOverlay(e);
  }
}
}
