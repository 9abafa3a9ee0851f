/*
 * Toggles a static display conduit that paints a grid of labelled test drawings in screen space on
 * every viewport's foreground pass. Three columns go through an Eto Graphics created from the
 * display pipeline. In each of those columns, Case draws the label, hands a fixed 115.5 by 48
 * rectangle to a drawing lambda and returns the y for the next cell. After that Graphics is
 * disposed, DrawDashColumn draws the remaining column straight on the pipeline with DisplayPens
 * through DashCase, and every size there is multiplied by the DPI scale. Because the conduit sits
 * in a static field, one run of the command turns it on and the next turns it off.
 */
using System;
using Eto.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using Color = System.Drawing.Color;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Visual sanity cases for the new <see cref="Display2dPath"/> route and for the
    /// Graphics.DrawPath / DrawArc / DrawLines / DrawPolygon calls that go through it. Cases 1
    /// and 2 are the same ellipse drawn with the new 2d path and with the old clipped polyline
    /// stroke, and should look identical.
    /// Run the command again to turn the conduit off.
    /// </summary>
    [CommandStyle(Style.Hidden)]
    public class TestDisplay2dPath : Command
    {
        /// <summary>
        /// The conduit's on/off state: null means off. Being static, it survives between command
        /// runs and is shared by all documents.
        /// </summary>
        static Display2dPathConduit conduit;

        public override string EnglishName { get { return "TestDisplay2dPath"; } }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Setting Enabled to false is what detaches the conduit from the pipeline. Only
            // nulling the field would leave it drawing with no way to reach it again.
            if (conduit != null)
            {
                conduit.Enabled = false;
                conduit = null;
                RhinoApp.WriteLine("TestDisplay2dPath: off");
            }
            else
            {
                conduit = new Display2dPathConduit { Enabled = true };
                RhinoApp.WriteLine("TestDisplay2dPath: on. Cases 1 and 2 are the same ellipse drawn");
                RhinoApp.WriteLine("through the new 2d path and through the old polyline stroke; they");
                RhinoApp.WriteLine("should look identical. The second column is dash patterns, drawn");
                RhinoApp.WriteLine("with a DisplayPen straight through the pipeline. The third is the");
                RhinoApp.WriteLine("other Eto shape calls now that they route through the 2d path.");
                RhinoApp.WriteLine("The fourth is DrawPath, read back out of the WPF geometry; the");
                RhinoApp.WriteLine("white overlays should sit centred on the red shapes. Run the");
                RhinoApp.WriteLine("command again to turn it off.");
            }
            // Redraw so the change shows at once instead of waiting for some unrelated redraw.
            doc.Views.Redraw();
            return Result.Success;
        }

        class Display2dPathConduit : DisplayConduit
        {
            /// <summary>
            /// CellWidth only places the dash column, at (Margin + CellWidth) * scale. The Eto
            /// columns use the literal offsets 420 and 630. CellHeight is the vertical step per
            /// case, and Margin is both the outer inset and the gap between a label and its
            /// rectangle.
            /// </summary>
            const float CellWidth = 210;
            const float CellHeight = 96;
            const float Margin = 16;

            /// <summary>
            /// Every cell in the first, third and fourth columns is drawn through the one Graphics
            /// g. Clip and transform changes made in one lambda therefore carry into the next
            /// unless that lambda undoes them.
            /// </summary>
            protected override void DrawForeground(DrawEventArgs e)
            {
                var font = SystemFonts.Default(8);
                // The Graphics and the label brush are disposed at the end of this block, before
                // DrawDashColumn draws through e.Display directly.
                using (var g = e.Display.CreateEtoGraphics())
                using (var labelBrush = new SolidBrush(Colors.White))
                {
                    // y starts at Margin and each Case returns y + CellHeight. Case 1 has its
                    // label at 16 and its rectangle from 32 to 80, and case 2's label lands at
                    // 112.
                    var y = Margin;
                    // The first column uses the Case overload without x, which puts every cell at
                    // x = Margin.
                    y = Case(g, font, labelBrush, y, "1  native 2d path", (gg, r) =>
                    {
                        using (var pen = new Pen(Colors.Red, 3))
                            gg.DrawEllipse(pen, r.X, r.Y, r.Width, r.Height);
                    });
                    y = Case(g, font, labelBrush, y, "2  old polyline stroke (clipped)", (gg, r) =>
                    {
                        // A real clip sends the ellipse down the old clipped stroke; the inset
                        // keeps it from clipping anything.
                        gg.SetClip(new RectangleF(0, 0, gg.ClipBounds.Width - 1, gg.ClipBounds.Height - 1));
                        using (var pen = new Pen(Colors.Red, 3))
                            gg.DrawEllipse(pen, r.X, r.Y, r.Width, r.Height);
                        // Undo the clip so later cases on the same Graphics draw unclipped.
                        gg.ResetClip();
                    });
                    y = Case(g, font, labelBrush, y, "3  thick pen, native", (gg, r) =>
                    {
                        using (var pen = new Pen(Colors.Yellow, 9))
                            gg.DrawEllipse(pen, r.X, r.Y, r.Width, r.Height);
                    });
                    y = Case(g, font, labelBrush, y, "4  dashed pen -> stipple fallback", (gg, r) =>
                    {
                        using (var pen = new Pen(Colors.Cyan, 2) { DashStyle = DashStyles.Dash })
                            gg.DrawEllipse(pen, r.X, r.Y, r.Width, r.Height);
                    });
                    // Translating to the cell centre first makes the 30 degree rotation pivot
                    // there, so the ellipse is drawn centred on the origin. RestoreTransform is
                    // needed because otherwise every later cell would be rotated too.
                    y = Case(g, font, labelBrush, y, "5  rotated 30 degrees, native", (gg, r) =>
                    {
                        gg.SaveTransform();
                        gg.TranslateTransform(r.X + r.Width * 0.5f, r.Y + r.Height * 0.5f);
                        gg.RotateTransform(30);
                        using (var pen = new Pen(Colors.Lime, 3))
                            gg.DrawEllipse(pen, -r.Width * 0.5f, -r.Height * 0.5f, r.Width, r.Height);
                        gg.RestoreTransform();
                    });
                    // The ellipse is given half the width and twice the height so that after
                    // scaling it fills the usual cell: 57.75 × 2 = 115.5 across and 96 × 0.5 = 48
                    // down.
                    y = Case(g, font, labelBrush, y, "6  scaled 2x/0.5x, native", (gg, r) =>
                    {
                        gg.SaveTransform();
                        gg.TranslateTransform(r.X, r.Y);
                        gg.ScaleTransform(2, 0.5f);
                        using (var pen = new Pen(Colors.Magenta, 3))
                            gg.DrawEllipse(pen, 0, 0, r.Width * 0.5f, r.Height * 2);
                        gg.RestoreTransform();
                    });
                    // The gradient runs from the cell's top-left to its bottom-right corner, so
                    // the colour changes along the stroke.
                    y = Case(g, font, labelBrush, y, "7  gradient pen -> rasterized", (gg, r) =>
                    {
                        using (var gradient = new LinearGradientBrush(Colors.Orange, Colors.Blue,
                            new PointF(r.X, r.Y), new PointF(r.Right, r.Bottom)))
                        using (var pen = new Pen(gradient, 4))
                            gg.DrawEllipse(pen, r.X, r.Y, r.Width, r.Height);
                    });

                    // Third column: the other Eto shape calls, now routed through the 2d path.
                    var x2 = Margin + 420;
                    // y restarts at Margin for the third column, and the x-taking overload places
                    // these cells at 436.
                    y = Margin;
                    // Both 9-wide lines span the same x range, the second 22 below the first. A
                    // square cap extends each end by half the pen width, 4.5, beyond where the
                    // butt-capped line stops.
                    y = Case(g, font, labelBrush, x2, y, "14  DrawLine, butt vs square cap", (gg, r) =>
                    {
                        var p1 = new PointF(r.X + 12, r.Y + 12);
                        var p2 = new PointF(r.Right - 12, r.Y + 12);
                        using (var cap = new Pen(Colors.Red, 9) { LineCap = PenLineCap.Butt })
                            gg.DrawLine(cap, p1, p2);
                        using (var cap = new Pen(Colors.Orange, 9) { LineCap = PenLineCap.Square })
                            gg.DrawLine(cap, p1.X, p1.Y + 22, p2.X, p1.Y + 22);
                    });
                    // DrawLines leaves the last point unjoined to the first, unlike the polygon in
                    // case 16.
                    y = Case(g, font, labelBrush, x2, y, "15  DrawLines, open polyline", (gg, r) =>
                    {
                        var points = new[]
                        {
                            new PointF(r.X, r.Bottom),
                            new PointF(r.X + r.Width * 0.25f, r.Y),
                            new PointF(r.X + r.Width * 0.5f, r.Bottom),
                            new PointF(r.X + r.Width * 0.75f, r.Y),
                            new PointF(r.Right, r.Bottom)
                        };
                        using (var pen = new Pen(Colors.Yellow, 5))
                            gg.DrawLines(pen, points);
                    });
                    y = Case(g, font, labelBrush, x2, y, "16  DrawPolygon, closed", (gg, r) =>
                    {
                        var points = new[]
                        {
                            new PointF(r.X + r.Width * 0.5f, r.Y),
                            new PointF(r.Right, r.Y + r.Height * 0.4f),
                            new PointF(r.X + r.Width * 0.8f, r.Bottom),
                            new PointF(r.X + r.Width * 0.2f, r.Bottom),
                            new PointF(r.X, r.Y + r.Height * 0.4f)
                        };
                        using (var pen = new Pen(Colors.Lime, 3))
                            gg.DrawPolygon(pen, points);
                    });
                    y = Case(g, font, labelBrush, x2, y, "17  DrawRectangle", (gg, r) =>
                    {
                        using (var pen = new Pen(Colors.Cyan, 3))
                            gg.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height);
                    });
                    // The arc starts at 45 degrees and sweeps 270, leaving a quarter of the
                    // ellipse undrawn.
                    y = Case(g, font, labelBrush, x2, y, "18  DrawArc, 45 sweep 270", (gg, r) =>
                    {
                        using (var pen = new Pen(Colors.Magenta, 3))
                            gg.DrawArc(pen, r.X, r.Y, r.Width, r.Height, 45, 270);
                    });
                    // A full 360 sweep is the edge case where the arc's end meets its start.
                    y = Case(g, font, labelBrush, x2, y, "19  DrawArc, full turn", (gg, r) =>
                    {
                        using (var pen = new Pen(Colors.White, 3))
                            gg.DrawArc(pen, r.X, r.Y, r.Width, r.Height, 0, 360);
                    });

                    // Fourth column: DrawPath, read back out of the WPF geometry. The white
                    // overlays, from the scalar DrawEllipse/DrawArc calls, should sit centred on
                    // the red shapes.
                    var x3 = Margin + 630;
                    // The fourth column restarts at the top at x = 646.
                    y = Margin;
                    // The 7-wide red stroke goes down first and the 2-wide white one on top. Any
                    // mismatch between the path read back and the scalar call shows as white
                    // outside the red band.
                    y = Case(g, font, labelBrush, x3, y, "20  DrawPath ellipse / DrawEllipse", (gg, r) =>
                    {
                        using (var path = new GraphicsPath())
                        {
                            path.AddEllipse(r.X, r.Y, r.Width, r.Height);
                            using (var pen = new Pen(Colors.Red, 7))
                                gg.DrawPath(pen, path);
                        }
                        using (var pen = new Pen(Colors.White, 2))
                            gg.DrawEllipse(pen, r.X, r.Y, r.Width, r.Height);
                    });
                    // Same start and sweep, 30 and 240, for both the path arc and the direct
                    // DrawArc, so the two should coincide.
                    y = Case(g, font, labelBrush, x3, y, "21  DrawPath arc / DrawArc", (gg, r) =>
                    {
                        using (var path = new GraphicsPath())
                        {
                            path.AddArc(r.X, r.Y, r.Width, r.Height, 30, 240);
                            using (var pen = new Pen(Colors.Red, 7))
                                gg.DrawPath(pen, path);
                        }
                        using (var pen = new Pen(Colors.White, 2))
                            gg.DrawArc(pen, r.X, r.Y, r.Width, r.Height, 30, 240);
                    });
                    // The figure comes from BuildTestFigure, which case 25 reuses with a clip, so
                    // the two cells can be compared side by side.
                    y = Case(g, font, labelBrush, x3, y, "22  DrawPath, lines + bezier (see 25)", (gg, r) =>
                    {
                        using (var path = new GraphicsPath())
                        {
                            BuildTestFigure(path, r);
                            using (var pen = new Pen(Colors.Yellow, 3))
                                gg.DrawPath(pen, path);
                        }
                    });
                    y = Case(g, font, labelBrush, x3, y, "23  DrawPath, two figures", (gg, r) =>
                    {
                        using (var path = new GraphicsPath())
                        {
                            // Two Add calls on one path give two separate figures, a rectangle in
                            // the left 45% and an ellipse in the right 45%.
                            path.AddRectangle(r.X, r.Y, r.Width * 0.45f, r.Height);
                            path.AddEllipse(r.X + r.Width * 0.55f, r.Y, r.Width * 0.45f, r.Height);
                            using (var pen = new Pen(Colors.Lime, 3))
                                gg.DrawPath(pen, path);
                        }
                    });
                    y = Case(g, font, labelBrush, x3, y, "24  DrawPath, path.Transform applied", (gg, r) =>
                    {
                        // The rectangle is built at the origin and moved into the cell only by the
                        // matrix, with x0 and y0 inset 6 and 4 from the cell corner.
                        var x0 = r.X + 6;
                        var y0 = r.Y + 4;
                        var width = r.Width * 0.55f;
                        var height = r.Height * 0.55f;
                        using (var path = new GraphicsPath())
                        {
                            path.AddRectangle(0, 0, width, height);
                            // With the cell width 115.5, width is 63.525, and the matrix sends
                            // corner (width, 0) to about (82.58 + x0, 15.88 + y0). That is 1.3 ×
                            // 63.525 across and 0.25 × 63.525 down.
                            using (var m = Eto.Drawing.Matrix.Create(1.3f, 0.25f, -0.15f, 0.8f, x0, y0))
                                path.Transform(m);
                            using (var pen = new Pen(Colors.Red, 7))
                                gg.DrawPath(pen, path);
                        }
                        // Same transform applied by hand for the white overlay.
                        PointF T(float px, float py) => new PointF(1.3f * px - 0.15f * py + x0, 0.25f * px + 0.8f * py + y0);
                        using (var pen = new Pen(Colors.White, 2))
                            gg.DrawPolygon(pen, new[] { T(0, 0), T(width, 0), T(width, height), T(0, height) });
                    });
                    y = Case(g, font, labelBrush, x3, y, "25  same figure, clipped -> rasterized", (gg, r) =>
                    {
                        // Same inset clip as case 2, so this figure takes the clipped route while
                        // drawing the same pixels as case 22.
                        gg.SetClip(new RectangleF(0, 0, gg.ClipBounds.Width - 1, gg.ClipBounds.Height - 1));
                        using (var path = new GraphicsPath())
                        {
                            BuildTestFigure(path, r);
                            using (var pen = new Pen(Colors.Yellow, 3))
                                gg.DrawPath(pen, path);
                        }
                        // Clear the clip so it does not carry into later frames or cells.
                        gg.ResetClip();
                    });
                }
                // Drawn after the Eto Graphics is disposed, directly on the display pipeline.
                DrawDashColumn(e);
            }

            /// <summary>
            /// The second column: dashed DisplayPens drawn straight through the 2d path, sized in
            /// screen pixels scaled by the display's DPI.
            /// </summary>
            static void DrawDashColumn(DrawEventArgs e)
            {
                // Unlike the Eto columns, every length here is multiplied by DpiScale. At scale
                // 1.5 the column sits at x = 339, and the shared dash pattern becomes 18 on, 9
                // off.
                var scale = e.Display.DpiScale;
                var x2 = (Margin + CellWidth) * scale;
                var y = Margin * scale;
                // Shared by cases 8, 9, 10 and 13. Case 12 builds its own four-entry pattern.
                float[] pattern = { 12 * scale, 6 * scale };

                y = DashCase(e, x2, y, scale, "8  dashed line 12/6, centered",
                    DashedPen(Color.Red, 3 * scale, pattern),
                    (path, r) => path.AddLine(new Point2d(r.X, r.Y + r.Height * 0.5f), new Point2d(r.Right, r.Y + r.Height * 0.5f)));
                y = DashCase(e, x2, y, scale, "9  dashed ellipse, closed",
                    DashedPen(Color.Yellow, 3 * scale, pattern),
                    (path, r) => path.AddEllipse(new Point2d(r.X, r.Y), r.Width, r.Height));
                y = DashCase(e, x2, y, scale, "10  dashed zigzag, dashes cross corners",
                    DashedPen(Color.Lime, 3 * scale, pattern),
                    (path, r) => path.AddPolyline(new[]
                    {
                        new Point2d(r.X, r.Y + r.Height),
                        new Point2d(r.X + r.Width * 0.25f, r.Y),
                        new Point2d(r.X + r.Width * 0.5f, r.Y + r.Height),
                        new Point2d(r.X + r.Width * 0.75f, r.Y),
                        new Point2d(r.X + r.Width, r.Y + r.Height)
                    }));
                // Only this case passes an explicit PatternOffset of 0. The others keep the
                // UnsetSingle default, so 8 and 11 differ in that one setting.
                y = DashCase(e, x2, y, scale, "11  same line, offset 0 (compare 8)",
                    DashedPen(Color.Red, 3 * scale, pattern, offset: 0),
                    (path, r) => path.AddLine(new Point2d(r.X, r.Y + r.Height * 0.5f), new Point2d(r.Right, r.Y + r.Height * 0.5f)));
                // The pattern has a zero-length entry between two gaps, making a dash, gap,
                // zero-length dash, gap sequence.
                y = DashCase(e, x2, y, scale, "12  dash-dot, dot squared at pen width",
                    DashedPen(Color.Cyan, 3 * scale, new[] { 12 * scale, 6 * scale, 0, 6 * scale }),
                    (path, r) => path.AddLine(new Point2d(r.X, r.Y + r.Height * 0.5f), new Point2d(r.Right, r.Y + r.Height * 0.5f)));
                // The returned y is dropped because this is the column's last cell.
                DashCase(e, x2, y, scale, "13  thick dashed, same 12/6 as 9",
                    DashedPen(Color.Magenta, 9 * scale, pattern),
                    (path, r) => path.AddEllipse(new Point2d(r.X, r.Y), r.Width, r.Height));
            }

            /// <summary>
            /// When no offset is passed, offset stays at RhinoMath.UnsetSingle and is written to
            /// PatternOffset as is.
            /// </summary>
            static DisplayPen DashedPen(Color color, float thickness, float[] pattern, float offset = RhinoMath.UnsetSingle)
            {
                // Screen-space thickness and PatternLengthInWorldUnits = false make both width and
                // pattern pixel lengths, which the caller has already scaled by DPI.
                var pen = new DisplayPen
                {
                    Color = color,
                    Thickness = thickness,
                    ThicknessSpace = Rhino.DocObjects.CoordinateSystem.Screen,
                    CapStyle = Rhino.DocObjects.LineCapStyle.Flat,
                    JoinStyle = Rhino.DocObjects.LineJoinStyle.Round,
                    PatternLengthInWorldUnits = false,
                    PatternOffset = offset
                };
                pen.SetPattern(pattern);
                return pen;
            }

            /// <summary>
            /// Works like Case for the dash column. The label sits 6 × scale below y at text height
            /// 11 × scale, the rectangle starts Margin × scale below y, and the return value is y +
            /// CellHeight × scale.
            /// </summary>
            static float DashCase(DrawEventArgs e, float x, float y, float scale, string label,
                DisplayPen pen, Action<Display2dPath, RectangleF> build)
            {
                e.Display.Draw2dText(label, Color.White, new Point2d(x, y + 6 * scale), false, (int)(11 * scale));
                var rect = new RectangleF(x, y + Margin * scale, 115.5f * scale, 48 * scale);
                // A new Display2dPath is filled by the lambda, drawn with the pen and disposed
                // within the same frame.
                using (var path = new Display2dPath())
                {
                    build(path, rect);
                    e.Display.DrawPath(path, pen);
                }
                return y + CellHeight * scale;
            }

            /// <summary>Lines and a bezier into one closed figure, for the DrawPath cases.</summary>
            static void BuildTestFigure(IGraphicsPath path, RectangleF r)
            {
                // Goes from the bottom-left up to 20% across the top, then a bezier starts at that
                // same point and ends at the top-right corner. The figure then drops to the
                // bottom-right, and CloseFigure joins back to the start.
                path.MoveTo(r.X, r.Bottom);
                path.LineTo(r.X + r.Width * 0.2f, r.Y);
                path.AddBezier(
                    new PointF(r.X + r.Width * 0.2f, r.Y),
                    new PointF(r.X + r.Width * 0.5f, r.Y + r.Height * 0.2f),
                    new PointF(r.X + r.Width * 0.7f, r.Bottom - r.Height * 0.2f),
                    new PointF(r.Right, r.Y));
                path.LineTo(r.Right, r.Bottom);
                path.CloseFigure();
            }

            /// <summary>
            /// First-column overload: passes Margin as x.
            /// </summary>
            static float Case(Eto.Drawing.Graphics g, Font font, Brush labelBrush, float y, string label,
                Action<Eto.Drawing.Graphics, RectangleF> draw)
            {
                return Case(g, font, labelBrush, Margin, y, label, draw);
            }

            static float Case(Eto.Drawing.Graphics g, Font font, Brush labelBrush, float x, float y, string label,
                Action<Eto.Drawing.Graphics, RectangleF> draw)
            {
                // Label at (x, y), rectangle Margin below it: for y = 16 the rectangle spans 32 to
                // 80, and the next cell starts at 112.
                g.DrawText(font, labelBrush, x, y, label);
                var rect = new RectangleF(x, y + Margin, 115.5f, 48);
                draw(g, rect);
                return y + CellHeight;
            }
        }
    }
}
