/*
 * Replaces one point cloud with two, dividing it either by a picked line or by how close each
 * point's color is to a reference color. RunCommand reads the split mode from persistent command
 * settings, lets the user pick the cloud, and calls one of two split helpers. The helpers return
 * the two parts through out parameters. Only when both parts are non-empty is the original deleted
 * and the two new clouds added with its attributes. The color mode also saves its reference color
 * and tolerance so they are offered again next time.
 */
using System;
using System.Drawing;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class SplitPointCloud : Command
    {
        private const int SplitByLine = 0;
        private const int SplitByColor = 1;
        /// <summary>
        /// Entered and stored as a percentage of MaximumColorDistance; 10 percent of about 441.67
        /// gives a distance threshold of about 44.17.
        /// </summary>
        private const double DefaultColorTolerance = 10d; // percent
        /// <summary>
        /// Serves as the "nothing saved yet" marker, which makes the color split start from the
        /// cloud's average color.
        /// </summary>
        private static readonly Color DefaultReferenceColor = Color.Empty;
        /// <summary>
        /// Euclidean RGB distance from black to white: sqrt(3 × 255²), about 441.67. This is the
        /// largest value ColorDistance can return.
        /// </summary>
        private static readonly double MaximumColorDistance = Math.Sqrt(3d) * 255d;

        public override string EnglishName
        {
            get { return LOC.COMMANDNAME("SplitPointCloud"); }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var settings = CommandsPlugIn.Instance.CommandSettings(GetType().Name);
            var split_by = settings.GetInteger("SplitBy", SplitByLine);
            // A stored value outside 0–1 falls back to splitting by line.
            if (split_by < 0 || split_by > 1)
                split_by = SplitByLine;

            var go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select point cloud to split", 3340));
            go.GeometryFilter = ObjectType.PointSet;

            var idxSplitByOption = go.AddOptionList(
              Localization.LocalizeCommandOptionName("SplitBy", 1337),
              new[] {
                Localization.LocalizeCommandOptionValue("Line", 1338),
                Localization.LocalizeCommandOptionValue("Color", 1339)
              },
              split_by
            );

            // Each option change loops back to the object prompt, and the new mode is saved at
            // once, so it persists even if the command is later cancelled.
            while (GetResult.Option == go.Get())
            {
                if (go.OptionIndex() == idxSplitByOption)
                {
                    split_by = go.Option().CurrentListOptionIndex;
                    settings.SetInteger("SplitBy", split_by);
                }
            }

            if (go.CommandResult() != Result.Success)
                return go.CommandResult();

            var objref = go.Object(0);
            var pc = objref?.PointCloud();
            if (pc == null) return Result.Failure;

            // The out variables declared in the first branch are in scope for the whole statement,
            // so the second branch writes to the same above and below.
            var result = split_by == SplitByColor ?
                         SplitByColorRange(pc, settings, out var above, out var below) :
                         SplitByCutLine(doc, pc, out above, out below);

            if (!Result.Success.Equals(result))
                return result;
            // If either part is missing or empty, nothing in the document is changed.
            if (above == null || below == null || above.Count == 0 || below.Count == 0)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("All the points are on the same side. The point cloud is not divided.", 1333));
                return Result.Nothing;
            }

            var attributes = objref.Object()?.Attributes;
            // The original is deleted before the parts are added, and each part reuses its
            // attributes such as layer and color.
            doc.Objects.Delete(objref, true);
            doc.Objects.AddPointCloud(above, attributes);
            doc.Objects.AddPointCloud(below, attributes);
            doc.Views.Redraw();

            return Result.Success;
        }

        private static Result SplitByCutLine(RhinoDoc doc, PointCloud cloud, out PointCloud above, out PointCloud below)
        {
            above = below = null;

            var active_view = doc.Views.ActiveView;
            var cplane = active_view.ActiveViewport.GetConstructionPlane();

            var gl = new GetLine {
                AcceptZeroLengthLine = false
            };
            var rc = gl.Get(out Line line);
            if (rc != Result.Success)
                return rc;

            // The plane contains the picked line and the construction-plane normal, so it stands
            // perpendicular to the active construction plane. In a Top view the cut follows the
            // line as drawn.
            var plane = new Plane(line.From, line.To, line.From + cplane.Plane.Normal);

            // Assigns above and below directly from the cloud's own split; a false return gives
            // Failure.
            if (!cloud.Split(plane, out above, out below))
                return Result.Failure;

            return Result.Success;
        }

        private static Result SplitByColorRange(PointCloud cloud, PersistentSettings settings, out PointCloud inside, out PointCloud outside)
        {
            inside = outside = null;

            // A cloud without colors returns Nothing rather than Failure, after a message.
            if (!cloud.ContainsColors)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("The point cloud has no colors.", 1334));
                return Result.Nothing;
            }

            var colors = cloud.GetColors();
            var points = cloud.GetPoints();
            // Colors and points are read by the same index in the loop below, so mismatched
            // lengths stop here.
            if (colors == null || points == null || colors.Length != points.Length)
            {
                return Result.Failure;
            }

            var reference_color = settings.GetColor("Color", DefaultReferenceColor);
            // For example, with no saved color and two points colored (0,0,0) and (255,255,255),
            // AverageColor gives (128,128,128) as the starting reference.
            if (reference_color == DefaultReferenceColor)
                reference_color = AverageColor(colors);

            var rc = RhinoGet.GetColor(Localization.LocalizeString("Color to split at", 1335), false, ref reference_color);
            if (rc != Result.Success)
                return rc;

            settings.SetColor("Color", reference_color);

            var tolerance = settings.GetDouble("ColorTolerance", DefaultColorTolerance);
            rc = RhinoGet.GetNumber(Localization.LocalizeString("Tolerance in percent", 1336), false, ref tolerance, 0d, 100d);
            if (rc != Result.Success)
                return rc;

            settings.SetDouble("ColorTolerance", tolerance);
            var tol = (tolerance / 100d) * MaximumColorDistance;

            // Normals are copied only when there is exactly one per point; otherwise the parts get
            // no normals.
            var normals = cloud.ContainsNormals ? cloud.GetNormals() : null;
            if (normals != null && normals.Length != points.Length)
                normals = null;

            var has_values = cloud.ContainsPointValues;
            var has_hidden = cloud.ContainsHiddenFlags;

            inside = new PointCloud();
            outside = new PointCloud();

            for (var i = 0; i < points.Length; i++)
            {
                // A distance equal to the threshold counts as inside. For example, reference
                // (100,100,100) and point (130,100,100) are 30 apart, which is within 44.17 at 10
                // percent.
                var to = ColorDistance(colors[i], reference_color) <= tol ?
                         inside : outside;

                if (normals != null)
                    to.Add(points[i], normals[i], colors[i]);
                else
                    to.Add(points[i], colors[i]);

                if (has_values || has_hidden)
                {
                    // Runs after the Add so that to[to.Count - 1] is the point just added. It then
                    // receives the source point's value, if that value is a valid double, and its
                    // hidden flag.
                    if (cloud.ExpertGetValues(i, out var _, out var _, out var _, out var value, out var hidden))
                    {
                        var item = to[to.Count - 1];
                        if (has_values && RhinoMath.IsValidDouble(value))
                            item.PointValue = value;
                        if (has_hidden && hidden)
                            item.Hidden = true;
                    }
                }
            }

            return Result.Success;
        }

        /// <summary>
        /// Compares only R, G and B, ignoring alpha. The int squares add up to at most 195075, so
        /// there is no overflow.
        /// </summary>
        private static double ColorDistance(Color a, Color b)
        {
            var dr = a.R - b.R;
            var dg = a.G - b.G;
            var db = a.B - b.B;

            return Math.Sqrt(dr * dr + dg * dg + db * db);
        }

        /// <summary>
        /// Each channel is rounded separately; Math.Round rounds halves to even, so 127.5 becomes
        /// 128. FromArgb with three arguments gives a fully opaque color, and an empty or null
        /// array yields Gray.
        /// </summary>
        private static Color AverageColor(Color[] colors)
        {
            if (colors == null || colors.Length == 0)
                return Color.Gray;

            double r = 0, g = 0, b = 0;
            foreach (var c in colors)
            {
                r += c.R;
                g += c.G;
                b += c.B;
            }

            var count = (double)colors.Length;
            r = Math.Round(r / count);
            g = Math.Round(g / count);
            b = Math.Round(b / count);

            return Color.FromArgb((int)r, (int)g, (int)b);
        }
    }
}
