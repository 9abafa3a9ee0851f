/*
 * Turns a rectangular tile and a list of lines into the hatch-line definitions of a repeating
 * pattern, and previews each tile with its axes and a dashed outline. SolveInstance maps every
 * line into the tile's plane, scales it so the tile's longer side is 1, and clips it to the tile.
 * It then hands each clipped line to the nested PatternBuilder. PatternBuilder snaps the line to a
 * direction that repeats through the tile corners and derives angle, base point, shift, offset and
 * dash lengths, which are scaled back to model units.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino;
using Rhino.Geometry;
using ApplicationSettings = Rhino.ApplicationSettings;

namespace IOComponents.Rhinoceros.Drafting;

public class Component_LinesPattern : ZuiComponent
{

   /// <summary>
   /// The order of these definitions matters: SolveInstance reads them by stepping an index through
   /// this array, so Tile must stay first and Lines second.
   /// </summary>
   private static readonly ParamDefinition[] inputs = {
      new((new Param_Rectangle
         {
            Name = "Tile",
            NickName = "T",
            Description = "A rectangle that defines the pattern tile."
         }).SetDefaultValue(new Rectangle3d(Plane.WorldXY, 1, 1))),
      new(new Param_Line {
         Name = "Lines",
         NickName = "L",
         Description = "The pattern segments.",
         Access = GH_ParamAccess.list
      })
   };

   private static readonly ParamDefinition[] outputs = {
      new(new Param_ModelHatchLine
         {
            Name = "Hatch Lines",
            NickName = "L",
            Description = "A list of hatch lines which define the pattern.",
            Access = GH_ParamAccess.list
         }
      )
   };

   /// <inheritdoc />
   public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

   /// <inheritdoc />
   public override Guid ComponentGuid => new("{F0B817E1-3C9F-4691-8F40-A27A8AD8CC70}");

   /// <inheritdoc />
   protected override Bitmap Icon => BitmapExtension.LoadSVG("LinesPattern");

   /// <inheritdoc />
   public Component_LinesPattern()
      : base("Lines Pattern",
         "L-Pattern", "Converts a set of lines on to a set of Model Hatch Lines",
         ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

   /// <inheritdoc />
   protected override ParamDefinition[] Inputs => inputs;

   /// <inheritdoc />
   protected override ParamDefinition[] Outputs => outputs;

   /// <inheritdoc />
   protected override void SolveInstance(IGH_DataAccess DA)
   {
      var index = 0;
      // Each read returns early on failure, so no output is set when either input is missing or
      // invalid.
      if (!TryGetData<Rectangle3d>(DA, inputs[index++].Param.Name, out var tile)) return;
      if (!TryGetDataList<Line?>(DA, inputs[index++].Param.Name, out var lines)) return;

      // Normalizing by the longer side keeps the pattern domain within 1 unit; e.g. a 4 x 2 tile
      // gives scale 4 and a normalized tile of 1 x 0.5.
      var scale = Math.Max(tile.Value.X.Length, tile.Value.Y.Length);
      // The plane is re-rooted at the rectangle's min corner so that tile-plane parameters start
      // at 0 at that corner.
      var base_point = tile.Value.Plane.PointAt(tile.Value.X.Min, tile.Value.Y.Min);
      var tile_plane = new Plane(base_point, tile.Value.Plane.XAxis, tile.Value.Plane.YAxis);

      var new_tile_x_len = tile.Value.X.Length / scale;
      var new_tile_y_len = tile.Value.Y.Length / scale;

      var clip_count = 0;
      // One entry per input line, null where the input item was null, so positions line up with
      // the input until the final filter.
      var clipped_lines = new List<PatternBuilder.Line2d?>(lines.Length);
      for (var i = 0; i < lines.Length; i++)
      {
         var line = lines[i];

         if (line.HasValue)
         {
            // ClosestParameter projects each endpoint onto the tile plane, giving coordinates
            // relative to the tile's min corner; any height above the plane is discarded.
            tile_plane.ClosestParameter(line.Value.From, out var u1, out var v1);
            tile_plane.ClosestParameter(line.Value.To, out var u2, out var v2);

            // With scale 4, a line from (1,0) to (3,2) becomes (0.25,0)-(0.75,0.5).
            var item = new PatternBuilder.Line2d(new Point2d(u1, v1) / scale, new Point2d(u2, v2) / scale);
            // Clip returns null when the line lies wholly outside the tile; such lines are counted
            // and later skipped.
            var clipped_line = item.Clip(new Interval(0, new_tile_x_len), new Interval(0, new_tile_y_len));
            if (!clipped_line.HasValue) clip_count++;
            clipped_lines.Add(clipped_line);
         }
         else
         {
            clipped_lines.Add(null);
         }
      }

      if (clip_count > 0) AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Some lines outside the Tile were clipped.");

      // Both flags are true: the domain uses the larger model limit and may grow its search for a
      // closer angle. PatternDomain throws if either normalized side is exactly zero.
      var domain = new PatternBuilder.PatternDomain(
         0, 0,
         new_tile_x_len, new_tile_y_len,
         true, true);
      // Adding the rectangle's own X and Y minimums brings the base point back into the
      // rectangle's plane coordinates after un-scaling.
      var origin = new Vector2d(tile.Value.X.Min, tile.Value.Y.Min);

      var segments = new List<ModelHatchLine>();

      foreach (var segment in clipped_lines)
      {
         if (!segment.HasValue)
         {
            segments.Add(null);
         }
         else
         {
            var line = new PatternBuilder.PatternLine(domain, segment.Value);

            // Shift and Offset are packed into one vector, with shift negated along X and offset
            // along Y, and every value except the angle is multiplied back by scale.
            var attributes = new ModelHatchLine.Attributes
            {
               Angle = line.Angle,
               Base = (line.Origin * scale) + origin,
               Offset = new Vector2d(-line.Shift, line.Offset) * scale,
               Segments = line.Dashes.Select(x => x * scale).ToArray()
            };

            segments.Add(attributes);
         }
      }


      // Finally assign the hatch lines to the output parameter.
      index = 0;
      // Null placeholders from rejected or null lines are dropped here, so the output can be
      // shorter than the input.
      TrySetDataList(DA, outputs[index++].Param.Name, () => segments.Where(x => x != null));
   }

   public override void DrawViewportWires(IGH_PreviewArgs args)
   {
      base.DrawViewportWires(args);

      // Previews every rectangle in the Tile input, drawing half-length arrows for the plane's X
      // (red) and Y (green) axes at its origin.
      foreach (var tile in Params.Input[0].VolatileData.AllData(true).OfType<GH_Rectangle>())
      {
         var rectangle = tile.Value;
         var origin = tile.Value.Plane.Origin;

         var arrow_x = tile.Value.Plane.XAxis;
         args.Display.DrawDirectionArrow(origin, arrow_x * 0.5, Color.DarkRed);

         var arrow_y = tile.Value.Plane.YAxis;
         args.Display.DrawDirectionArrow(origin, arrow_y * 0.5, Color.DarkGreen);


         using var curve = new PolylineCurve(rectangle.ToPolyline());

         // The 15/15 dash pattern is in screen units, not world units, so the outline dashes look
         // the same at any zoom.
         var pen = new Rhino.Display.DisplayPen
         {
            Color = Attributes.Selected ? args.WireColour_Selected : ApplicationSettings.AppearanceSettings.LockedObjectColor,
            Thickness = args.DefaultCurveThickness * args.Display.DpiScale,
            PatternBySegment = true,
            PatternLengthInWorldUnits = false
         };
         pen.SetPattern(new[] { 15f, 15f });

         args.Display.DrawCurve(curve, pen);
      }
   }

   /// <summary>
   /// Pure 2D geometry helpers that choose, for a segment inside a normalized tile, a direction
   /// that repeats through tile corners and derive its hatch spacing.
   /// </summary>
   private static class PatternBuilder
   {
      const double ZeroTol = 0.000005; // Tolerance to consider any value 0
      const int CoordResolution = 16;  // [digits]
      /// <summary>
      /// Half of the search extent, in tile units, bounds the tile counts tried in
      /// CalculateSafeAngles; the detail limit is used when model_pattern is false.
      /// </summary>
      const double MaxModelDomain = 100.0;
      const double MaxDetailDomain = 10.0;
      /// <summary>
      /// Expand stops once the search extent exceeds this many times the starting limit.
      /// </summary>
      const int MaxDomainMult = 8; // recursions
      const int RatioResolution = 2; // [digits]
      /// <summary>
      /// Largest accepted angle error, in radians, before GetBestAngle tries a larger search
      /// extent.
      /// </summary>
      const double AngleCorrRatio = 0.01;

      /// <summary>
      /// Immutable 2D segment whose endpoints are stored lowest-Y first.
      /// </summary>
      public readonly struct Line2d
      {
         public readonly Point2d From;
         public readonly Point2d To;

         public Line2d(Point2d start_p, Point2d end_p)
         {
            // Ordering by Y means the direction always points upward or horizontally, which keeps
            // Angle within [0, π].
            From = start_p.Y <= end_p.Y ? start_p : end_p;
            To = start_p.Y <= end_p.Y ? end_p : start_p;
         }

         public override string ToString() => $"{{{From}}}, {{{To}}}";

         public Vector2d Direction => To - From;

         public double Angle
         {
            get
            {
               // Because To.Y is never below From.Y, Atan2 here yields a value from 0 to π; e.g. a
               // horizontal segment pointing left gives π.
               var angle = Math.Atan2(To.Y - From.Y, To.X - From.X);
               return angle < 0 ? angle + (Math.PI * 2) : angle;
            }
         }

         public Point2d Center => new((To.X + From.X) * 0.5, (To.Y + From.Y) * 0.5);

         public double Length
         {
            get
            {
               var d = Direction;
               return Math.Sqrt(d.X * d.X + d.Y * d.Y);
            }
         }

         /// <summary>
         /// The cross product is twice the area of the triangle p1-p2-point, so the test is for
         /// collinearity with the infinite line, and the tolerance scales with segment length
         /// rather than measuring distance.
         /// </summary>
         public bool IsPointOnLine(in Point2d point, double tolerance = ZeroTol)
         {
            var p1 = From;
            var p2 = To;
            var p = point;
            // Use the cross product to check for collinearity
            return Math.Abs((p1.X - p.X) * (p2.Y - p.Y) - (p1.Y - p.Y) * (p2.X - p.X)) <= tolerance;
         }

         /// <summary>
         /// Intersects the two infinite lines with the determinant form; only an exactly zero
         /// denominator, meaning parallel lines, returns null.
         /// </summary>
         public Point2d? Intersect(Line2d pat_line)
         {
            double det(Point2d a, Point2d b) => a.X * b.Y - a.Y * b.X;

            var ac = new Point2d(From.X - To.X, pat_line.From.X - pat_line.To.X);
            var bd = new Point2d(From.Y - To.Y, pat_line.From.Y - pat_line.To.Y);
            var div = det(ac, bd);

            if (div == 0) return null;

            var abcd = new Point2d(det(From, To), det(pat_line.From, pat_line.To));
            var x = det(abcd, ac) / div;
            var y = det(abcd, bd) / div;

            return new Point2d(x, y);
         }

         [Flags]
         private enum OutCode
         {
            Inside = 0,
            Left = 1,
            Right = 2,
            Bottom = 4,
            Top = 8
         }

         /// <summary>
         /// Standard counter-clockwise rotation about the pivot, which defaults to the world
         /// origin.
         /// </summary>
         static Point2d Rotate(Point2d point, double angle, Point2d? origin = null)
         {
            var pivot_point = origin ?? Point2d.Origin;

            var tx = point.X - pivot_point.X;
            var ty = point.Y - pivot_point.Y;

            var x = pivot_point.X + (tx * Math.Cos(angle) - ty * Math.Sin(angle));
            var y = pivot_point.Y + (tx * Math.Sin(angle) + ty * Math.Cos(angle));

            return new Point2d(x, y);
         }

         /// <summary>
         ///    Rotate a line by a given angle around a pivot point.
         /// </summary>
         /// <param name="angle">The angle in radians to which to rotate the line.</param>
         /// <param name="origin">The pivot point.</param>
         /// <returns>A new rotated line.</returns>
         public Line2d Rotate(double angle, Point2d? origin = null) =>
            new(Rotate(From, angle, origin), Rotate(To, angle, origin));

         /// <summary>
         /// Sets a Cohen–Sutherland out-code: one horizontal bit and one vertical bit at most,
         /// Inside when both coordinates are within the intervals, including on the boundary.
         /// </summary>
         private static OutCode IsPointOutside(Point2d point, Interval x, Interval y)
         {
            // Calculate the outcode for entry point
            var code = OutCode.Inside;

            if (point.X < x.Min)
               code |= OutCode.Left;
            else if (point.X > x.Max)
               code |= OutCode.Right;
            if (point.Y < y.Min)
               code |= OutCode.Bottom;
            else if (point.Y > y.Max)
               code |= OutCode.Top;

            return code;
         }
         /// <summary>
         /// Cohen–Sutherland clipping. Each pass moves one outside endpoint onto a boundary until
         /// both are inside or both share an outside bit. E.g. (-0.5,0.25)-(0.5,0.25) against
         /// [0,1]x[0,0.5] gives (0,0.25)-(0.5,0.25).
         /// </summary>
         public Line2d? Clip(Interval x, Interval y)
         {
            var p0 = From;
            var p1 = To;

            // Calculate the two outcodes for the ends of the line segment
            var outside1 = IsPointOutside(p0, x, y);
            var outside2 = IsPointOutside(p1, x, y);

            while (true)
            {
               // If both endpoints lie within the rectangle, the line segment can be accepted.
               if ((outside1 | outside2) == 0)
               {
                  return new Line2d(p0, p1);
               }

               // If both endpoints share an outcode bit, the segment can be rejected.
               if ((outside1 & outside2) != 0)
               {
                  return null;
               }

               // An external out code is chosen.
               var external = outside1 != 0 ? outside1 : outside2;

               // Find intersection with boundaries depending on the external out code.
               double x_new = 0, y_new = 0;

               // Division is non-zero here: the other endpoint cannot share the Top bit, or the
               // segment would have been rejected, so the two Y values differ. The same holds for
               // the other three branches.
               if (external.HasFlag(OutCode.Top))
               {
                  // Point is above the clip window.
                  y_new = y.Max;
                  x_new = p0.X + (p1.X - p0.X) * (y.Max - p0.Y) / (p1.Y - p0.Y);
               }
               else if (external.HasFlag(OutCode.Bottom))
               {
                  // Point is below the clip window.
                  y_new = y.Min;
                  x_new = p0.X + (p1.X - p0.X) * (y.Min - p0.Y) / (p1.Y - p0.Y);
               }
               else if (external.HasFlag(OutCode.Right))
               {
                  // Point is to the right of the clip window.
                  x_new = x.Max;
                  y_new = p0.Y + (p1.Y - p0.Y) * (x.Max - p0.X) / (p1.X - p0.X);
               }
               else if (external.HasFlag(OutCode.Left))
               {
                  // Point is to the left of the clip window.
                  x_new = x.Min;
                  y_new = p0.Y + (p1.Y - p0.Y) * (x.Min - p0.X) / (p1.X - p0.X);
               }

            // Now we move outside point to intersection point to clip and repeat the loop.
            if (external == outside1)
               {
                  // The moved endpoint's out-code is recomputed so the next pass sees its new
                  // position.
                  p0.X = x_new;
                  p0.Y = y_new;
                  outside1 = IsPointOutside(p0, x, y);
               }
               else
               {
                  p1.X = x_new;
                  p1.Y = y_new;
                  outside2 = IsPointOutside(p1, x, y);
               }
            }
         }
      }

      /// <summary>
      /// Sortable by GridAngle so PatternDomain can binary-search its list; Shift, Offset and Span
      /// are NaN unless a subclass supplies them.
      /// </summary>
      public abstract class PatternGrid : IComparable<PatternGrid>
      {
         public virtual double GridAngle { get; }
         public virtual double Shift => double.NaN;
         public virtual double Offset => double.NaN;
         public virtual double Span => double.NaN;

         public int CompareTo(PatternGrid other) => GridAngle.CompareTo(other.GridAngle);
      }

      /// <summary>
      /// Carries only an angle and serves as the search key for List.BinarySearch.
      /// </summary>
      public class PatternGridKey : PatternGrid
      {
         public PatternGridKey(double angle) => GridAngle = angle;

         public override double GridAngle { get; }
      }

      /// <summary>
      /// Describes the family of parallel lines running through tile corners in the direction of
      /// u_tiles tiles across and v_tiles tiles up.
      /// </summary>
      public class PatternGridInstance : PatternGrid
      {
         public readonly Vector2d _domain;
         public readonly bool _flipped;
         public readonly double _diag_angle;
         public readonly Line2d _axis_line;
         public readonly double _angle;
         public readonly int _u_tiles;
         public readonly int _v_tiles;
         public readonly double _domain_u;
         public readonly double _domain_v;
         public readonly double _offset_direction;

         public PatternGridInstance(Vector2d domain, double diag_angle, int u_tiles, int v_tiles, bool flipped = false)
         {
            _domain = domain;
            _flipped = flipped;
            _diag_angle = diag_angle;
            // The axis runs from the origin to the corner u_tiles x v_tiles tiles away, so lines
            // in this direction repeat exactly every Span.
            _axis_line = new Line2d(Point2d.Origin, new Point2d(_domain.X * u_tiles, _domain.Y * v_tiles));

            // Directions no steeper than the tile diagonal are measured from the horizontal;
            // steeper ones swap the u and v roles and use an angle measured against the vertical.
            if (_axis_line.Angle <= _diag_angle)
            {
               _offset_direction = _flipped ? 1 : -1;
               _angle = _axis_line.Angle;
               _u_tiles = u_tiles;
               _v_tiles = v_tiles;
               _domain_u = _domain.X;
               _domain_v = _domain.Y;
            }
            else
            {
               _offset_direction = _flipped ? -1 : 1;
               _angle = _flipped ? _axis_line.Angle - Math.PI * 0.5 : Math.PI * 0.5 - _axis_line.Angle;
               _u_tiles = v_tiles;
               _v_tiles = u_tiles;
               _domain_u = _domain.Y;
               _domain_v = _domain.X;
            }
         }

         /// <summary>
         /// A grid is usable only when Shift found a tile corner on the neighbouring line.
         /// </summary>
         public bool IsValid() => !double.IsNaN(Shift);

         public override string ToString() => RhinoMath.ToDegrees(GridAngle).ToString();

         /// <summary>
         /// The flipped grid keeps the axis direction, which leans right (0 to π/2); the unflipped
         /// one mirrors it to π minus that angle. E.g. one tile across and none up gives 0 flipped
         /// and π unflipped.
         /// </summary>
         public override double GridAngle => _flipped ? _axis_line.Angle : Math.PI - _axis_line.Angle;

         public override double Offset
         {
            get
            {
               if (_angle < Math.PI * 0.5)
               {
                  // Perpendicular spacing between neighbouring lines, signed by _offset_direction.
                  // For a 1 x 1 tile and one tile each way, 1·cos45°/1 ≈ 0.707; for a 1 x 0.5
                  // tile, flipped, one across and two up, it is −0.354.
                  return Math.Abs((_domain_v * Math.Cos(_angle)) / _u_tiles) * _offset_direction;
               }

               return Math.Abs((_domain_u * Math.Sin(_angle)) / _v_tiles) * _offset_direction;
            }
         }

         /// <summary>
         /// Distance along the line direction between a line's start and the matching corner on the
         /// neighbouring line.
         /// </summary>
         public override double Shift
         {
            get
            {
               if (_angle == 0) return 0;

               if (_u_tiles == 1 && _v_tiles == 1)
               {
                  // With one tile each way, the next corner projects onto the direction at
                  // domain_u·cos(angle), e.g. 0.707 for a 1 x 1 tile.
                  return Math.Abs(_domain_u * Math.Cos(_angle));
               }

               var offset = Offset;

               // The move vector is the perpendicular offset, pointing down-right, which gives the
               // neighbouring line.
               var mv_x = Math.Abs(offset * Math.Sin(_angle));
               var mv_y = -Math.Abs(offset * Math.Cos(_angle));

               var move = new Vector2d(mv_x, mv_y);

               var start_point = Point2d.Origin;
               var end_point = new Point2d(_domain_u * _u_tiles, _domain_v * _v_tiles);

               var offset_start = start_point + move;
               var offset_end = end_point + move;

               var offset_line = new Line2d(offset_start, offset_end);

               var point = FindCornerOnLine(in offset_line);

               // NaN when no corner lies on the neighbouring line; IsValid then rejects the grid.
               // For the 1 x 0.5 tile example the corner (0.5,0) is found at distance 0.354.
               return point != null ? offset_line.From.DistanceTo((Point2d)point) : double.NaN;
            }
         }

         /// <summary>
         /// Scans corners within the first u_tiles x v_tiles block only and returns the first one
         /// collinear with the line.
         /// </summary>
         private Point2d? FindCornerOnLine(in Line2d offset_line)
         {
            int i;

            for (i = 0; i < _u_tiles; i++)
            {
               for (var j = 0; j < _v_tiles; j++)
               {
                  var corner_point = new Point2d(_domain_u * i, _domain_v * j);
                  if (offset_line.IsPointOnLine(corner_point, tolerance: ZeroTol))
                  {
                     return corner_point;
                  }
               }
            }

            return null;
         }

         /// <summary>
         /// The repeat length along the line, so a dash plus its gap always covers this distance.
         /// </summary>
         public override double Span => _axis_line.Length;

      }

      /// <summary>
      /// Holds the normalized tile and a sorted list of candidate grid directions, which can be
      /// rebuilt over a larger search extent on demand.
      /// </summary>
      public class PatternDomain
      {
         public Point2d _origin;
         public Point2d _corner;
         public Vector2d _bounds;
         public Vector2d u_vec;
         public Vector2d v_vec;
         public Line2d diagonal;
         public double _max_domain;
         public double _target_domain;
         public bool _expandable;
         private List<PatternGrid> _safe_angles;

         public PatternDomain(double start_u, double start_v, double end_u, double end_v, bool model_pattern, bool expandable)
         {
            _origin = new Point2d(Math.Min(start_u, end_u), Math.Min(start_v, end_v));
            _corner = new Point2d(Math.Max(start_u, end_u), Math.Max(start_v, end_v));
            _bounds = _corner - _origin;

            // A zero-width or zero-height tile gives no valid grid directions, so construction
            // stops here.
            if (IsZero()) throw new Exception("Can not process zero domain.");

            u_vec = new Vector2d(_bounds.X, 0);
            v_vec = new Vector2d(0, _bounds.Y);
            _max_domain = model_pattern ? MaxModelDomain : MaxDetailDomain;
            _expandable = expandable;
            _target_domain = _max_domain;

            // The diagonal's angle decides, for every grid, whether it is measured from the
            // horizontal or the vertical.
            diagonal = new Line2d(Point2d.Origin, new Point2d(_bounds.X, _bounds.Y));

            CalculateSafeAngles();
         }

         private bool IsZero()
         {
            return _bounds.X == 0 || _bounds.Y == 0;
         }

         /// <summary>
         /// Rebuilds the list from scratch each time, so it depends only on the current
         /// _target_domain.
         /// </summary>
         private void CalculateSafeAngles()
         {
            var u_tile = 1;
            var v_tile = 1;

            // Seeded with horizontal in both senses, both tile diagonals and vertical; these
            // include angle 0 and π, so any angle from 0 to π has entries on both sides.
            _safe_angles = new List<PatternGrid>
            {
               new PatternGridInstance(_bounds, diagonal.Angle, u_tile, 0),
               new PatternGridInstance(_bounds, diagonal.Angle, u_tile, 0, flipped: true),
               new PatternGridInstance(_bounds, diagonal.Angle, u_tile, v_tile),
               new PatternGridInstance(_bounds, diagonal.Angle, u_tile, v_tile, flipped: true),
               new PatternGridInstance(_bounds, diagonal.Angle, 0, v_tile)
            };

            // Ratio 1 is pre-registered because the seed already covers the 1 x 1 directions; e.g.
            // 2 x 2 is skipped as a duplicate of it.
            var predefined_ratios = new HashSet<double> { 1.0 };

            // Tile counts grow while the covered extent stays within half the target; e.g. a 1 x
            // 0.5 tile with target 100 tries u up to 50 and v up to 100.
            for (; _bounds.X * u_tile <= _target_domain * 0.5; u_tile++)
            {
               for (v_tile = 1; _bounds.Y * v_tile <= _target_domain * 0.5; v_tile++)
               {
                  // Rounded to three decimals, so ratios that agree to that precision are treated
                  // as the same direction and added only once.
                  var ratio = Math.Round((double)v_tile / u_tile, 3);

                  if (predefined_ratios.Contains(ratio)) continue;

                  var regular_grid = new PatternGridInstance(_bounds, diagonal.Angle, u_tile, v_tile);
                  if (!regular_grid.IsValid()) continue;

                  var flipped_grid = new PatternGridInstance(_bounds, diagonal.Angle, u_tile, v_tile, flipped: true);
                  if (!flipped_grid.IsValid()) continue;

                  _safe_angles.Add(regular_grid);
                  _safe_angles.Add(flipped_grid);

                  predefined_ratios.Add(ratio);
               }
            }

            // Sorting by GridAngle is required by the BinarySearch in GetGridParams.
            _safe_angles.Sort();
         }

         /// <summary>
         /// Grows the search extent by half the starting limit and rebuilds the list. From 100 it
         /// steps 150, 200 … 850; the next call returns false.
         /// </summary>
         private bool Expand()
         {
            if (_target_domain > (_max_domain * MaxDomainMult)) return false;

            // Find a rational increment
            // The max_domain is guaranteed to be a rational division, so is an integer by default
            _target_domain += _max_domain / 2;

            CalculateSafeAngles();

            return true;
         }

         /// <summary>
         /// Returns the grid whose angle is closest to the requested one, comparing the neighbours
         /// on either side of the insertion point.
         /// </summary>
         private PatternGrid GetGridParams(double axis_angle)
         {
            var insert_point = _safe_angles.BinarySearch(new PatternGridKey(axis_angle));

            if (insert_point >= 0) return _safe_angles[insert_point];

            // A negative binary search result represents the bitwise complement
            // of the index of the next value that is greater the desired angle, therefore the A-1 value is the smallest.
            insert_point = ~insert_point;

            // An insertion point at or past the last index returns the last entry without
            // comparing it to its lower neighbour.
            if (insert_point >= _safe_angles.Count - 1) return _safe_angles[_safe_angles.Count - 1];

            var cl_small = axis_angle - _safe_angles[insert_point - 1].GridAngle;
            var cl_big = _safe_angles[insert_point].GridAngle - axis_angle;

            return cl_small < cl_big ?
               _safe_angles[insert_point - 1] :
               _safe_angles[insert_point];
         }

         private double GetRequiredCorrection(double axis_angle) => Math.Abs(axis_angle - GetGridParams(axis_angle).GridAngle);

         /// <summary>
         /// Expandable domains keep enlarging the search until the closest grid is within
         /// AngleCorrRatio or Expand refuses; then the closest grid is returned.
         /// </summary>
         public PatternGrid GetBestAngle(double axis_angle)
         {
            if (_expandable)
            {
               while (GetRequiredCorrection(axis_angle) >= AngleCorrRatio)
               {
                  if (!Expand()) break;
               }
            }

            return GetGridParams(axis_angle);
         }
      }

      /// <summary>
      /// A user segment snapped to the closest repeating grid direction, exposing the values needed
      /// for one hatch line.
      /// </summary>
      public class PatternLine
      {
         private readonly PatternDomain _domain;
         private readonly PatternGrid _grid;
         private readonly Line2d Stroke; // Deformated stroke

         public PatternLine(PatternDomain pat_domain, in Line2d line)
         {
            _domain = pat_domain;
            // Choosing the grid may enlarge the domain's candidate list, which later lines then
            // reuse.
            _grid = _domain.GetBestAngle(line.Angle);

            // Rotating about the segment's centre makes it lie exactly at the grid angle while
            // keeping its length and midpoint.
            var rotation = Angle - line.Angle;
            Stroke = line.Rotate(rotation, line.Center);
         }

         public double Angle => _grid.GridAngle;
         public Point2d Origin
         {
            get
            {
               // Left-leaning directions are anchored at the tile's bottom-right corner, others at
               // its origin; the stroke end nearer that corner becomes the base point.
               var relative_zero = Angle <= Math.PI * 0.5 ? Point2d.Origin : new Point2d(_domain.u_vec.Length, 0);
               var from_distance = relative_zero.DistanceToSquared(Stroke.From);
               var to_distance = relative_zero.DistanceToSquared(Stroke.To);

               return from_distance <= to_distance ? Stroke.From : Stroke.To;
            }
         }
         public double Shift => _grid.Shift;
         public double Offset => _grid.Offset;
         /// <summary>
         /// Returns one dash of the stroke length followed by the remaining gap to Span, stored as
         /// a negative value; e.g. span 1.414 and stroke 0.707 give {0.707, −0.707}.
         /// </summary>
         public double[] Dashes
         {
            get
            {
               var stroke_len = Stroke.Length;
               var neg_space = _grid.Span - stroke_len;
               return new[] { stroke_len, -neg_space };
            }
         }


      }
   }

}
