/*
 * Previews a linetype on a white tile by filling, in black, the outline geometry that Rhino's
 * DrawingUtilities.CreateCurvePreviewGeometry produces for a five-pointed star drawn with that
 * linetype. Render sizes the star and converts the model linetype into a Rhino linetype. It
 * rescales the dash pattern when the pattern's total length falls outside a set range, then fills
 * each returned outline inside a margin.
 */
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace IOComponents.ContentViewers
{
    public class GH_LinetypePreviewContainer : GH_PreviewContainer
    {
        private readonly ModelLinetype m_linetype;

        public GH_LinetypePreviewContainer(IGH_ActiveObject owner, ModelLinetype linetype) : base(owner)
        {
            m_linetype = linetype;
        }

        /// <summary>
        /// Yields the path as a string only when a linetype is present and its Path is a
        /// ModelContentName; otherwise it yields null.
        /// </summary>
        public override string Message => m_linetype?.Path is Grasshopper.Rhinoceros.ModelContentName path ? (string)path : null;

        public override bool Render(Graphics graphics, RectangleF region, int alpha)
        {
            // A missing or invalid linetype draws nothing and reports false.
            if (m_linetype == null || !m_linetype.IsValid)
            {
                return false;
            }

            Color white = Color.White;
            Color black = Color.Black;
            // Ratio of the device DPI to the 96 DPI baseline, used as the pen width, so at 144 DPI
            // the pen is 1.5 wide.
            float dpi = graphics.DpiX / 96.0f;

            using (var brush = new SolidBrush(Color.FromArgb(alpha, white)))
            {
                graphics.FillRectangle(brush, region);
            }

            var pen = new Pen(Color.FromArgb(alpha, black), dpi);
            pen.StartCap= ToLineCap(m_linetype.CapStyle);
            pen.EndCap = ToLineCap(m_linetype.CapStyle);
            pen.LineJoin = ToLineJoin(m_linetype.JoinStyle);

            using (pen)
            {
                using (var brush = new SolidBrush(Color.FromArgb(alpha, black)))
                {
                    // The margin is a fifth of the shorter side; for a 100 × 60 region it is 12,
                    // so the drawing is shifted by 6 and confined to 88 × 48, centred in the tile.
                    double margin = Math.Min((int)region.Width, (int)region.Height) / 5.0;

                    using (var curve = CreateStarPreviewCurve((int)region.Width, (int)region.Height))
                    {
                        using (var linetypeAdapter = m_linetype.ToLinetype(null))
                        {
                            // rescale
                            linetypeAdapter.WidthUnits = UnitSystem.None;
                            int segmentCount = linetypeAdapter.SegmentCount;
                            // Only patterns with more than one segment are measured; the sum of
                            // their lengths is the length of one repeat.
                            if (segmentCount > 1)
                            {
                                double total = 0.0;
                                for (int i = 0; i < segmentCount; i++)
                                {
                                    linetypeAdapter.GetSegment(i, out double length, out _);
                                    total += length;
                                }

                                if (total > 0)
                                {
                                    double factor = 50.0 / total;
                                    // A total from 1 to 10 inclusive is kept. Otherwise every
                                    // segment is multiplied by 10 / total so the repeat sums to
                                    // 10, keeping its visibility flag; for example, a total of 20
                                    // halves each segment, and a total of 0.5 multiplies each by
                                    // 20.
                                    if (factor < 5.0 || factor > 50.0)
                                    {
                                        double rescale = 10.0 / total;
                                        for (int i = 0; i < segmentCount; i++)
                                        {
                                            linetypeAdapter.GetSegment(i, out double segment, out bool visible);
                                            linetypeAdapter.SetSegment(i, rescale * segment, visible);
                                        }
                                    }
                                }
                            }

                            // The caller's transform is restored in finally, so the margin
                            // translation does not outlast this call even if preview generation
                            // throws.
                            System.Drawing.Drawing2D.Matrix transform = graphics.Transform;
                            try
                            {
                                graphics.TranslateTransform((float)(region.X + margin * 0.5), (float)(region.Y + margin * 0.5));
                                foreach (Point2f[] outline in Rhino.UI.DrawingUtilities.CreateCurvePreviewGeometry(curve, linetypeAdapter, (int)(region.Width - margin), (int)(region.Height - margin)))
                                {
                                    // The final point of each outline is dropped, and outlines
                                    // left with fewer than three points are skipped because they
                                    // enclose no area. Winding fill keeps overlapping parts
                                    // filled.
                                    PointF[] polygon = outline.Take(outline.Length - 1).Select(v => new PointF(v.X, v.Y)).ToArray();
                                    if (polygon.Length > 2)
                                    {
                                        graphics.FillPolygon(brush, polygon, System.Drawing.Drawing2D.FillMode.Winding);
                                    }
                                }
                            }
                            finally
                            {
                                graphics.Transform = transform;
                            }
                        }
                    }
                }
            }

            return true;
        }

        private static Curve[] CreatePreviewCurves(int width, int height)
        {
            return new[]
            {
                CreatePreviewCurve(width, (int)(height / 2.0)),
                CreateStarPreviewCurve(width, height),
            };
        }

        private static Curve CreatePreviewCurve(int width, int height)
        {
            // Builds a degree-3 curve through four points forming one S-shaped wave across the
            // width. Integer division applies, so width 100 puts the inner points at x 33 and 66.
            Curve curve = Curve.CreateInterpolatedCurve(
                new List<Point3d>
                {
                    new Point3d(0.0, 0.0, 0.0),
                    new Point3d(width / 3, height / 2, 0.0),
                    new Point3d(2 * width / 3, -height / 2, 0.0),
                    new Point3d(width, 0.0, 0.0)
                },
                3);

            double length = curve.GetLength();
            // Uniform scaling brings the curve length to 50 whatever the width and height.
            curve.Scale(50.0 / length);
            return curve;
        }

        private static PolylineCurve CreateStarPreviewCurve(int width, int height)
        {
            // Ten vertices 36 degrees apart, starting at π/2, alternate between an outer radius of
            // half the shorter side and an inner radius of half that, giving five spikes. For 100
            // × 60, the centre is (50, 30) and the radii are 30 and 15.
            double rxC = width / 2.0;
            double ryC = height / 2.0;
            double rcOuter = Math.Min(width, height) / 2.0;
            double rcInner = rcOuter * 0.5;
            int numSpikes = 10;
            double angleStep = (2.0 * Math.PI) / numSpikes;
            double startAngle = Math.PI / 2.0;

            var points = new List<Point3d>();

            for (int i = 0; i < numSpikes; i++)
            {
                double angle = startAngle + i * angleStep;

                double r = (i % 2 == 0) ? rcOuter : rcInner;
                double px = rxC + r * Math.Cos(angle);
                double py = ryC + r * Math.Sin(angle);

                points.Add(new Point3d(px, py, 0.0));
            }
            points.Add(points[0]);

            var curve = new PolylineCurve(points);

            double length = curve.GetLength();
            // The perimeter is scaled to 110, so a dash pattern normalised to 10 repeats about 11
            // times around the star.
            curve.Scale(110.0 / length);

            return curve;
        }

        /// <summary>
        /// Maps a nullable cap style to its GDI+ counterpart; null or any unlisted value yields
        /// Round.
        /// </summary>
        private static System.Drawing.Drawing2D.LineCap ToLineCap(Rhino.DocObjects.LineCapStyle? lineCapStyle)
        {
            if (lineCapStyle.HasValue)
            {
                switch (lineCapStyle.GetValueOrDefault())
                {
                    case Rhino.DocObjects.LineCapStyle.Round:
                        return System.Drawing.Drawing2D.LineCap.Round;
                    case Rhino.DocObjects.LineCapStyle.Flat:
                        return System.Drawing.Drawing2D.LineCap.Flat;
                    case Rhino.DocObjects.LineCapStyle.Square:
                        return System.Drawing.Drawing2D.LineCap.Square;
                }
            }

            return System.Drawing.Drawing2D.LineCap.Round;
        }

        /// <summary>
        /// Maps join styles the same way, again defaulting to Round for null or unlisted values.
        /// </summary>
        private static System.Drawing.Drawing2D.LineJoin ToLineJoin(Rhino.DocObjects.LineJoinStyle? lineJoinStyle)
        {
            if (lineJoinStyle.HasValue)
            {
                switch (lineJoinStyle.GetValueOrDefault())
                {
                    case Rhino.DocObjects.LineJoinStyle.Round:
                        return System.Drawing.Drawing2D.LineJoin.Round;
                    case Rhino.DocObjects.LineJoinStyle.Miter:
                        return System.Drawing.Drawing2D.LineJoin.Miter;
                    case Rhino.DocObjects.LineJoinStyle.Bevel:
                        return System.Drawing.Drawing2D.LineJoin.Bevel;
                }
            }

            return System.Drawing.Drawing2D.LineJoin.Round;
        }
    }
}
