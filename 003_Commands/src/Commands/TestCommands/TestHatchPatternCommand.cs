/*
 * Builds a line-fill hatch pattern from curves the user draws over a picked rectangle, which acts
 * as the repeating tile. RunCommand converts the rectangle and the curves into millimeter or inch
 * pattern units and flattens the curves into straight segments. It then puts each segment into
 * tile coordinates, normalized so the longer tile side is 1, and clips it to the tile.
 * PatternBuilder snaps each segment's direction to the nearest direction from the tile origin to
 * some tile-lattice corner. From that direction it derives the base point, offset, shift and
 * dashes so the lines repeat across tiles. The results are scaled back to pattern units and stored
 * under a chosen name as a new or replaced pattern, which becomes the current one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;


namespace Commands.Commands.TestCommands
{

    [CommandStyle(Style.Hidden)]
    public class TestHatchPatternCommand : Command
    {

        public override string EnglishName => "TestHatchPattern";

        protected override Result RunCommand(
            RhinoDoc doc,
            RunMode mode)
        {

            // ltol is the length below which flattened segments are dropped, and ltol times scaler
            // is the polyline tolerance; atol is the polyline angle tolerance of 6 degrees.
            const double ltol = 1e-3;
            var atol = RhinoMath.ToRadians(6.0);

            // factor converts document lengths into the returned pattern unit system, either
            // millimeters or inches.
            var unit_system = GetUnitSystem(doc, out var factor);

            var result = RhinoGet.GetRectangle("Pattern tile rectangle", out var points);
            if (result != Result.Success)
                return result;

            // Page space gives a drafting pattern and any other space a model pattern; this flag
            // picks the default name and AlwaysModelDistances.
            var is_model_pattern = (doc.ActiveSpace != ActiveSpace.PageSpace);
            // points[0] is the tile corner, and points[1] and points[3] are its neighbors along
            // the two sides; the Plane constructor unitizes the axes, so plane parameters later
            // measure real distances along the tile edges.
            var origin = points[0];
            var xaxis = points[1] - points[0];
            var yaxis = points[3] - points[0];
            var plane = new Plane(origin, xaxis, yaxis);
            var pattern_rect = new Rectangle3d(plane, xaxis.Length * factor, yaxis.Length * factor);
            // The longer side becomes the normalizing length; for a 20 by 10 mm tile, scaler is
            // 20, domain_u is 1 and domain_v is 0.5.
            double scaler = Math.Max(pattern_rect.X.Length, pattern_rect.Y.Length);
            var domain_u = pattern_rect.X.Length / scaler;
            var domain_v = pattern_rect.Y.Length / scaler;
            // Scaling about the plane origin by factor makes the later plane parameters come out
            // in pattern units, matching pattern_rect.
            var transform = Transform.Scale(plane.Origin, factor);


            result = RhinoGet.GetMultipleObjects(
                "Select curves to define the pattern",
                false,
                ObjectType.Curve,
                out var rh_objrefs
            );
            if (result != Result.Success)
                return result;

            var lines = new List<Line>();
            // Curves are flattened into the tile plane before conversion, and OfType discards any
            // conversion result that is not a PolylineCurve, including null.
            var selected_curves = rh_objrefs
                .Select(x => x.Curve().ProjectToPlane(plane).ToPolyline(ltol * scaler, atol, 0, 0))
                .OfType<PolylineCurve>();

            foreach (var crv in selected_curves)
            {
                var pl = crv.ToPolyline();
                for (int i = 0; i < pl.SegmentCount; i++)
                {
                    var line = pl.SegmentAt(i);
                    // Very short segments are skipped because they give no usable direction.
                    if (line.Length < ltol)
                        continue;
                    lines.Add(line);
                }
            }

            // The command fails when no segment survives flattening and filtering.
            if (lines.Count == 0)
                return Result.Failure;

            var pattern_lines = new List<PatternBuilder.Line2d>(lines.Count);
            foreach (var item in lines)
            {
                var line = item;
                // Line is a struct, so this transforms the local copy and leaves the list entry
                // unchanged.
                line.Transform(transform);
                plane.ClosestParameter(line.From, out var from_u, out var from_v);
                plane.ClosestParameter(line.To, out var to_u, out var to_v);

                // Dividing by scaler gives tile coordinates with the longer side equal to 1, and
                // Clip trims each segment to the tile; a segment wholly outside the tile comes
                // back null.
                var p_line = new PatternBuilder.Line2d(
                    new Point2d(from_u, from_v) / scaler,
                    new Point2d(to_u, to_v) / scaler
                ).Clip(
                    new Interval(0.0, domain_u),
                    new Interval(0.0, domain_v)
                );

                if (p_line is not {} value)
                    continue;

                pattern_lines.Add(value);
            }

            // Both flags are passed as true, so the model domain limit applies and the angle
            // search may widen its lattice.
            var domain = new PatternBuilder.PatternDomain(
                0.0, 0.0,
                domain_u, domain_v,
                true,
                true
            );

            var hatch_lines = new List<HatchLine>();
            foreach (var item in pattern_lines)
            {
                // PatternLine snaps the segment to a lattice direction and reports its repeat
                // parameters in normalized units.
                var hatch_line = new PatternBuilder.PatternLine(domain, item);
                // Multiplying by scaler returns the normalized values to pattern units; the offset
                // vector carries the negated shift along the line and the perpendicular spacing
                // across it.
                var line = new HatchLine()
                {
                    Angle = hatch_line.Angle,
                    BasePoint = new Point2d(hatch_line.Origin.X, hatch_line.Origin.Y) * scaler,
                    Offset = new Vector2d(-hatch_line.Shift, hatch_line.Offset) * scaler,
                };
                // Dash and gap lengths are scaled the same way.
                line.SetDashes(hatch_line.Dashes.Select(x => x * scaler));
                hatch_lines.Add(line);
            }

            // check that the hatch pattern isn't defined already
            var name = (is_model_pattern ? "Model" : "Drafting") + " Pattern";
            // The first unused numbered name is offered; if "Model Pattern 1" and "Model Pattern
            // 2" exist, the default becomes "Model Pattern 3".
            int suffix = 1;
            while (doc.HatchPatterns.FindName($"{name} {suffix}") != null)
                suffix += 1;
            name = $"{name} {suffix}";

            var go = new GetString();
            go.SetCommandPrompt("Hatch pattern name");
            go.SetDefaultString(name);
            // Cancel ends the command, a typed string replaces the name, and any other result
            // keeps the default.
            GetResult nameResult = go.GetLiteralString();
            if (nameResult == GetResult.Cancel)
                return Result.Cancel;
            else if (nameResult == GetResult.String)
                name = go.StringResult();

            // A typed name may match an existing pattern even though the default did not.
            var existing_pattern = doc.HatchPatterns.FindName(name);
            HatchPattern pattern;
            if (existing_pattern != null)
            {
                // User chose to abort if the hatch pattern already exists
                bool replace_pattern = false;
                result = RhinoGet.GetBool(
                    $"The \"{name}\" hatch pattern already exists. Do you want to replace it? ",
                    false, "No", "Yes", ref replace_pattern);
                // Answering No yields Success here, so the command ends reporting success with
                // nothing changed.
                if (result != Result.Success || !replace_pattern)
                    return result;

                // Reusing the table entry keeps its index, which sends the later code down the
                // Modify path.
                pattern = existing_pattern;
            }
            else
            {
                pattern = new HatchPattern() { Name = name };
            }

            // These properties are set the same way for new and replaced patterns.
            pattern.FillType = HatchPatternFillType.Lines;
            pattern.SetHatchLines(hatch_lines);
            pattern.PatternUnitSystem = unit_system;
            pattern.AlwaysModelDistances = is_model_pattern;

            int index = -1;
            bool success = false;
            // A pattern that is not yet in the table has a negative index and is added; an
            // existing one is modified in place at its index.
            if (pattern.Index < 0)
            {
                index = doc.HatchPatterns.Add(pattern);
                success = index >= 0;
            }
            else
            {
                index = pattern.Index;
                success = doc.HatchPatterns.Modify(pattern, pattern.Index, false);
            }
            // Only a pattern that was stored without error becomes the current hatch pattern.
            if (success)
                doc.HatchPatterns.CurrentHatchPatternIndex = index;


            return success ? Result.Success : Result.Failure;

        }

        /// <summary>
        /// Returns Millimeters for metric documents and Inches otherwise, and sets factor to the
        /// document unit length divided by that unit's length; a document in meters gives 1 / 0.001
        /// = 1000, and one in feet gives 0.3048 / 0.0254 = 12.
        /// </summary>
        private static UnitSystem GetUnitSystem(RhinoDoc doc, out double factor)
        {
            var is_model_pattern = (doc.ActiveSpace != ActiveSpace.PageSpace);
            UnitSystem unit_system = is_model_pattern ? doc.ModelUnitSystem : doc.PageUnitSystem;
            double doc_factor = 1.0;
            // A custom unit system reports its own meters-per-unit value through the last out
            // parameter.
            if (unit_system == UnitSystem.Custom)
                doc.GetCustomUnitSystem(is_model_pattern, out _, out doc_factor);
            else
                doc_factor = RhinoMath.MetersPerUnit(unit_system);

            UnitSystem use_unit_system = doc.IsMetricUnitSystem(is_model_pattern) ? UnitSystem.Millimeters : UnitSystem.Inches;
            var factor_use = RhinoMath.MetersPerUnit(use_unit_system);
            factor = doc_factor / factor_use;

            return use_unit_system;
        }


        /// <summary>
        /// Holds the geometry used to turn tile segments into repeating hatch lines: segment math,
        /// candidate lattice directions, and per-line pattern parameters.
        /// </summary>
        private static class PatternBuilder
        {
            /// <summary>
            /// Bound on the cross product when testing whether a lattice corner lies on a line.
            /// </summary>
            private const double ZeroTol = 5e-06;
            private const int CoordResolution = 16;
            /// <summary>
            /// Starting lattice extents in normalized units; tile counts are limited so that a run
            /// of tiles spans at most half the current target extent.
            /// </summary>
            private const double MaxModelDomain = 100.0;
            private const double MaxDetailDomain = 10.0;
            /// <summary>
            /// Expansion stops once the target extent exceeds this multiple of the starting extent.
            /// </summary>
            private const int MaxDomainMult = 8;
            private const int RatioResolution = 2;
            /// <summary>
            /// Angle error, in radians, at or above which GetBestAngle keeps widening the lattice.
            /// </summary>
            private const double AngleCorrRatio = 0.01;

            /// <summary>
            /// Immutable 2D segment whose endpoints are always stored with From no higher than To.
            /// </summary>
            public readonly struct Line2d
            {
                public readonly Point2d From;
                public readonly Point2d To;

                public Line2d(Point2d start_p, Point2d end_p)
                {
                    // Ordering by Y makes a segment and its reverse produce the same Angle, so
                    // direction and orientation don't matter.
                    From = start_p.Y <= end_p.Y ? start_p : end_p;
                    To = start_p.Y <= end_p.Y ? end_p : start_p;
                }

                public override string ToString()
                {
                    return $"{{{From}}}, {{{To}}}";
                }

                public Vector2d Direction => To - From;

                public double Angle
                {
                    get
                    {
                        double angle = Math.Atan2(To.Y - From.Y, To.X - From.X);
                        // Because To is never below From, the angle lies between 0 and π; the wrap
                        // into the 0 to 2π range only affects negative results.
                        return angle < 0.0 ? angle + RhinoMath.TwoPI : angle;
                    }
                }
                public Point2d Center => new Point2d((To.X + From.X) * 0.5, (To.Y + From.Y) * 0.5);

                public double Length
                {
                    get
                    {
                        var direction = Direction;
                        return Math.Sqrt(direction.X * direction.X + direction.Y * direction.Y);
                    }
                }

                /// <summary>
                /// Tests collinearity with the infinite line through From and To, not containment
                /// within the segment.
                /// </summary>
                public bool IsPointOnLine(in Point2d point, double tolerance = ZeroTol)
                {
                    var A = From;
                    var B = To;
                    var P = point;

                    // Check if the point is collinear with the line segment
                    double crossProduct = (A.X - P.X) * (B.Y - P.Y) - (A.Y - P.Y) * (B.X - P.X);
                    // The cross product is twice the triangle area, so the test effectively scales
                    // with segment length as well as with the point's distance from the line.
                    return Math.Abs(crossProduct) <= tolerance;
                }

                public Point2d? Intersect(Line2d pat_line)
                {
                    var xdiff = new Point2d(From.X - To.X, pat_line.From.X - pat_line.To.X);
                    var ydiff = new Point2d(From.Y - To.Y, pat_line.From.Y - pat_line.To.Y);
                    var det = Cross(xdiff, ydiff);
                    if (det == 0.0)
                        return null;

                    var crp1 = new Point2d(Cross(From, To), Cross(pat_line.From, pat_line.To));
                    var x = Cross(crp1, xdiff) / det;
                    var y = Cross(crp1, ydiff) / det;
                    return new Point2d(x, y);
                }

                /// <summary>
                /// Counterclockwise rotation about origin, which defaults to the world origin.
                /// </summary>
                private static Point2d Rotate(Point2d point, double angle, Point2d? origin = null)
                {
                    var o = origin ?? Point2d.Origin;

                    double translatedX = point.X - o.X;
                    double translatedY = point.Y - o.Y;

                    double cos = Math.Cos(angle);
                    double sin = Math.Sin(angle);

                    return new Point2d(
                        o.X + (translatedX * cos - translatedY * sin),
                        o.Y + (translatedX * sin + translatedY * cos));
                }

                /// <summary>
                /// The rebuilt segment goes through the constructor again, so From and To may swap
                /// after rotation.
                /// </summary>
                public Line2d Rotate(double angle, Point2d? origin = null)
                {
                    return new Line2d(
                        Rotate(From, angle, origin),
                        Rotate(To, angle, origin));
                }

                /// <summary>
                /// Cohen–Sutherland region bits; a point can be both left or right and below or
                /// above.
                /// </summary>
                [Flags]
                private enum OutCode
                {
                    Inside = 0x00,
                    Left = 0x01,
                    Right = 0x02,
                    Bottom = 0x04,
                    Top = 0x08,
                }

                private static OutCode IsPointOutside(Point2d point, Interval x, Interval y)
                {
                    OutCode result = OutCode.Inside;

                    if (point.X < x.Min)
                        result |= OutCode.Left;
                    else if (point.X > x.Max)
                        result |= OutCode.Right;
                    if (point.Y < y.Min)
                        result |= OutCode.Bottom;
                    else if (point.Y > y.Max)
                        result |= OutCode.Top;

                    return result;
                }

                /// <summary>
                /// Cohen–Sutherland clipping: tile 0..1 by 0..0.5, segment (0.5, 0.25) to (1.5,
                /// 0.75); the end is Top and Right, Top is handled first, giving i = 0.5 + 1 × 0.25
                /// / 0.5 = 1.0, j = 0.5, so the result is (0.5, 0.25) to (1.0, 0.5).
                /// </summary>
                public Line2d? Clip(Interval x, Interval y)
                {
                    var P0 = From;
                    var P1 = To;

                    var p0_code = IsPointOutside(P0, x, y);
                    var p1_code = IsPointOutside(P1, x, y);

                    while (true)
                    {
                        // Both endpoints inside: the segment is accepted as it stands.
                        if ((p0_code | p1_code) == OutCode.Inside)
                        {
                            return new Line2d(P0, P1);
                        }

                        // A shared outside bit means both ends lie beyond the same edge, so
                        // nothing is visible.
                        if ((p0_code & p1_code) != OutCode.Inside)
                        {
                            return null;
                        }

                        // Clipping always works on an outside endpoint, the first one if both are
                        // outside.
                        var code = p0_code != OutCode.Inside ? p0_code : p1_code;

                        var i = 0.0;
                        var j = 0.0;
                        // Edges are tried in order Top, Bottom, Right, Left; each division is
                        // nonzero because the other endpoint is not beyond that same edge.
                        if (code.HasFlag(OutCode.Top))
                        {   // point is above the clip window
                            j = y.Max;
                            i = P0.X + (P1.X - P0.X) * (y.Max - P0.Y) / (P1.Y - P0.Y);
                        }
                        else if (code.HasFlag(OutCode.Bottom))
                        {  // point is below the clip window
                            j = y.Min;
                            i = P0.X + (P1.X - P0.X) * (y.Min - P0.Y) / (P1.Y - P0.Y);
                        }
                        else if (code.HasFlag(OutCode.Right))
                        {   // point is to the right of clip window
                            i = x.Max;
                            j = P0.Y + (P1.Y - P0.Y) * (x.Max - P0.X) / (P1.X - P0.X);
                        }
                        else if (code.HasFlag(OutCode.Left))
                        {  // point is to the left of clip window
                            i = x.Min;
                            j = P0.Y + (P1.Y - P0.Y) * (x.Min - P0.X) / (P1.X - P0.X);
                        }

                        // Now we move outside point to intersection point to clip
                        // and get ready for next pass.
                        if (code == p0_code)
                        {
                            P0.X = i;
                            P0.Y = j;
                            // Recomputing the code lets the loop either accept the segment or clip
                            // again against another edge.
                            p0_code = IsPointOutside(P0, x, y);
                        }
                        else
                        {
                            P1.X = i;
                            P1.Y = j;
                            p1_code = IsPointOutside(P1, x, y);
                        }
                    }
                }



                /// <summary>
                /// Z component of the 2D cross product.
                /// </summary>
                internal static double Cross(Point2d a, Point2d b) => a.X * b.Y - a.Y * b.X;
            }

            /// <summary>
            /// Base for lattice directions, ordered by GridAngle so a sorted list can be binary
            /// searched; spacing values default to NaN.
            /// </summary>
            public abstract class PatternGrid : IComparable<PatternGrid>
            {
                public virtual double GridAngle { get; }
                public virtual double Shift => double.NaN;
                public virtual double Offset => double.NaN;
                public virtual double Span => double.NaN;

                /// <summary>
                /// Comparing against null throws, so lists of grids must not contain null entries.
                /// </summary>
                public int CompareTo(PatternGrid? other) => GridAngle.CompareTo(other!.GridAngle);
            }

            /// <summary>
            /// Carries only an angle and serves as the search key for BinarySearch.
            /// </summary>
            public class PatternGridKey : PatternGrid
            {
                public PatternGridKey(double angle) => GridAngle = angle;
                public override double GridAngle { get; }
            }

            /// <summary>
            /// Direction from the tile origin to the lattice corner at u_tiles tile widths and
            /// v_tiles tile heights, with the spacing and shift its parallel lines need to pass
            /// through all tile corners.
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
                    _axis_line = new Line2d(Point2d.Origin, new Point2d(_domain.X * u_tiles, _domain.Y * v_tiles));
                    // Directions steeper than the tile diagonal swap the roles of u and v, so
                    // _angle, _domain_u and _domain_v are measured from the nearer tile axis and
                    // never exceed the diagonal.
                    if (_axis_line.Angle <= _diag_angle)
                    {
                        _offset_direction = _flipped ? 1.0 : -1.0;
                        _angle = _axis_line.Angle;
                        _u_tiles = u_tiles;
                        _v_tiles = v_tiles;
                        _domain_u = _domain.X;
                        _domain_v = _domain.Y;
                    }
                    else
                    {
                        _offset_direction = _flipped ? -1.0 : 1.0;
                        // After the swap, _angle becomes the angle from the vertical axis, with
                        // its sign taken from the flipped state.
                        _angle = _flipped ? _axis_line.Angle - RhinoMath.HalfPI : RhinoMath.HalfPI - _axis_line.Angle;
                        _u_tiles = v_tiles;
                        _v_tiles = u_tiles;
                        _domain_u = _domain.Y;
                        _domain_v = _domain.X;
                    }
                }

                /// <summary>
                /// An instance whose shift found no lattice corner is rejected.
                /// </summary>
                public bool IsValid()
                {
                    return !double.IsNaN(Shift);
                }

                /// <summary>
                /// The axis angle lies in 0 to π/2; flipped keeps it, and unflipped mirrors it into
                /// π/2 to π. For a 1 by 0.5 tile with one tile each way, the axis angle is about
                /// 0.464, giving 0.464 flipped and about 2.678 unflipped.
                /// </summary>
                public override double GridAngle => _flipped ?
                    _axis_line.Angle :
                    RhinoMath.Pi - _axis_line.Angle;


                /// <summary>
                /// Perpendicular spacing between neighboring parallel lines, signed by
                /// _offset_direction. For a 1 by 0.5 tile with one tile each way, it is 0.5 ×
                /// cos(0.464) ≈ 0.447.
                /// </summary>
                public override double Offset
                {
                    get
                    {
                        if (_angle < RhinoMath.HalfPI)
                        {
                            return Math.Abs(_domain_v * Math.Cos(_angle) / _u_tiles) * _offset_direction;
                        }

                        return Math.Abs(_domain_u * Math.Sin(_angle) / _v_tiles) * _offset_direction;
                    }
                }
                /// <summary>
                /// Distance along the line between base points of neighboring lines. It is zero for
                /// axis-aligned lines and NaN when no lattice corner lies on the offset line.
                /// </summary>
                public override double Shift
                {
                    get
                    {
                        if (_angle == 0.0)
                            return 0.0;
                        if (_u_tiles == 1 && _v_tiles == 1)
                        {
                            // With a single tile each way, the neighbor passes through corner
                            // (domain_u, 0), so the shift is the tile width projected onto the
                            // line: 1 × cos(0.464) ≈ 0.894 for a 1 by 0.5 tile.
                            return Math.Abs(_domain_u * Math.Cos(_angle));
                        }

                        // Otherwise the axis line is moved by the offset, perpendicular to it and
                        // downward, and the first lattice corner found on the moved line fixes the
                        // shift.
                        var offset = Offset;
                        var x = Math.Abs(offset * Math.Sin(_angle));
                        var y = -Math.Abs(offset * Math.Cos(_angle));
                        var offset_vector = new Vector2d(x, y);

                        var pt_from = Point2d.Origin;
                        var pt_to = new Point2d(_domain_u * _u_tiles, _domain_v * _v_tiles);

                        var offset_from = pt_from + offset_vector;
                        var offset_to = pt_to + offset_vector;
                        var offset_line = new Line2d(offset_from, offset_to);

                        Point2d? min_intersection = FindGridPointOnLine(in offset_line);
                        if (min_intersection != null)
                        {
                            return offset_line.From.DistanceTo(min_intersection.Value);
                        }

                        return double.NaN;
                    }
                }

                /// <summary>
                /// Length of the axis line, which is the repeat period of a dash along this
                /// direction.
                /// </summary>
                public override double Span => _axis_line.Length;

                /// <summary>
                /// Scans corners in order of u and then v and returns the first one within ZeroTol;
                /// null if none qualifies.
                /// </summary>
                private Point2d? FindGridPointOnLine(in Line2d offset_line)
                {
                    for (int current_u = 0; current_u < _u_tiles; current_u++)
                    {
                        for (int current_v = 0; current_v < _v_tiles; current_v++)
                        {
                            var pt = new Point2d(
                                _domain_u * current_u,
                                _domain_v * current_v
                            );
                            if (offset_line.IsPointOnLine(in pt, ZeroTol))
                            {
                                return pt;
                            }

                        }
                    }

                    return null;
                }
            }

            /// <summary>
            /// Normalized tile extent with the sorted list of candidate directions, widened on
            /// demand to find directions closer to a requested angle.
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

                public PatternDomain(
                    double start_u, double start_v,
                    double end_u, double end_v,
                    bool model_pattern, bool expandable)
                {
                    // Min and max order the corners, so swapped start and end values give the same
                    // domain.
                    _origin = new Point2d(Math.Min(start_u, end_u), Math.Min(start_v, end_v));
                    _corner = new Point2d(Math.Max(start_u, end_u), Math.Max(start_v, end_v));
                    _bounds = _corner - _origin;
                    // A zero width or height would make the lattice directions meaningless, so it
                    // throws.
                    if (IsZero())
                    {
                        throw new Exception("Can not process zero domain.");
                    }
                    u_vec = new Vector2d(_bounds.X, 0.0);
                    v_vec = new Vector2d(0.0, _bounds.Y);

                    if (model_pattern)
                    {
                        _max_domain = MaxModelDomain;
                    }
                    else
                    {
                        _max_domain = MaxDetailDomain;
                    }
                    _expandable = expandable;
                    _target_domain = _max_domain;
                    // The diagonal angle decides, inside each instance, whether u and v are
                    // swapped.
                    diagonal = new Line2d(Point2d.Origin, new Point2d(_bounds.X, _bounds.Y));


                    CalculateSafeAngles();
                }

                private bool IsZero()
                {
                    return _bounds.X == 0.0 || _bounds.Y == 0.0;
                }

                private void CalculateSafeAngles()
                {
                    int init_u = 1;
                    int init_v = 1;
                    // Seeds horizontal (angles 0 and π), both tile diagonals, and vertical (π/2),
                    // so the list always covers 0 through π.
                    _safe_angles = new List<PatternGrid>
                    {
                        new PatternGridInstance(_bounds, diagonal.Angle, init_u, 0),
                        new PatternGridInstance(_bounds, diagonal.Angle, init_u, 0, true),
                        new PatternGridInstance(_bounds, diagonal.Angle, init_u, init_v),
                        new PatternGridInstance(_bounds, diagonal.Angle, init_u, init_v, true),
                        new PatternGridInstance(_bounds, diagonal.Angle, 0, init_v),
                    };

                    // Ratio 1 is preset because the diagonal pair is already present, and any u
                    // equal to v gives that same direction.
                    var used_ratios = new HashSet<double>() { 1.0 };

                    // For a 1 by 0.5 tile at a target extent of 100, u runs to 50 and v runs to
                    // 100.
                    while (_bounds.X * init_u <= _target_domain * 0.5)
                    {
                        init_v = 1;
                        while (_bounds.Y * init_v <= _target_domain * 0.5)
                        {
                            // Tile counts with the same v/u ratio point the same way for a given
                            // tile, so only the first such pair, rounded to three decimals, is
                            // kept.
                            var ratio = Math.Round((double)init_v / (double)init_u, 3);
                            if (!used_ratios.Contains(ratio))
                            {
                                var instance = new PatternGridInstance(_bounds, diagonal.Angle, init_u, init_v);
                                // A pair is added only when both mirrored directions have a valid
                                // shift, which keeps the list symmetric.
                                if (instance.IsValid())
                                {
                                    var instance_flipped = new PatternGridInstance(_bounds, diagonal.Angle, init_u, init_v, true);
                                    if (instance_flipped.IsValid())
                                    {
                                        _safe_angles.Add(instance);
                                        _safe_angles.Add(instance_flipped);
                                        used_ratios.Add(ratio);
                                    }
                                }
                            }
                            init_v++;
                        }
                        init_u++;
                    }
                    // Sorting by GridAngle prepares the list for the binary search in
                    // GetGridParams.
                    _safe_angles.Sort();
                }

                /// <summary>
                /// Raises the target by half the starting extent and rebuilds the list; from 100 it
                /// grows in steps of 50 up to 850, after which it returns false.
                /// </summary>
                private bool Expand()
                {
                    if (_target_domain > _max_domain * MaxDomainMult)
                        return false;

                    _target_domain += _max_domain * 0.5;
                    CalculateSafeAngles();

                    return true;
                }

                /// <summary>
                /// Returns the stored direction nearest to axis_angle; this requires an angle of at
                /// least 0, which Line2d.Angle provides and the seeded angle 0 matches.
                /// </summary>
                private PatternGrid GetGridParams(double axis_angle)
                {
                    var search_pattern = new PatternGridKey(axis_angle);
                    var probe = _safe_angles.BinarySearch(search_pattern);

                    if (probe >= 0)
                        return _safe_angles[probe];

                    // The complement of a negative BinarySearch result is the index of the first
                    // larger angle.
                    if (probe < 0)
                        probe = ~probe;

                    // At or past the final slot, the largest angle is returned without comparing
                    // it to its neighbor.
                    if (probe >= _safe_angles.Count - 1)
                        return _safe_angles[_safe_angles.Count - 1];

                    var prev = axis_angle - _safe_angles[probe - 1].GridAngle;
                    var next = _safe_angles[probe].GridAngle - axis_angle;

                    // The lower neighbor wins only when strictly closer, so ties go to the larger
                    // angle.
                    if (prev < next)
                        return _safe_angles[probe - 1];

                    return _safe_angles[probe];
                }

                private double GetRequiredCorrection(double axis_angle)
                {
                    return Math.Abs(axis_angle - GetGridParams(axis_angle).GridAngle);
                }

                /// <summary>
                /// An expandable domain keeps widening its lattice until the nearest direction lies
                /// within AngleCorrRatio or Expand refuses; the closest direction found is returned
                /// either way.
                /// </summary>
                public PatternGrid GetBestAngle(double axis_angle)
                {
                    if (_expandable)
                    {
                        while (GetRequiredCorrection(axis_angle) >= AngleCorrRatio)
                        {
                            if (!Expand())
                            {
                                break;
                            }
                        }
                    }

                    return GetGridParams(axis_angle);

                }

            }


            /// <summary>
            /// One drawn segment snapped to a lattice direction, expressed as hatch-line parameters
            /// in normalized tile units.
            /// </summary>
            public class PatternLine
            {
                private readonly PatternDomain _domain;
                private readonly PatternGrid _grid;
                private readonly Line2d Stroke;

                public PatternLine(PatternDomain pat_domain, in Line2d line)
                {
                    _domain = pat_domain;
                    _grid = _domain.GetBestAngle(line.Angle);
                    // Rotating about the center turns the segment onto the snapped direction while
                    // keeping its length and midpoint.
                    Stroke = line.Rotate(Angle - line.Angle, line.Center);
                }

                public double Angle => _grid.GridAngle;

                /// <summary>
                /// Base point is the stroke end nearer the tile's lower-left corner for angles up
                /// to π/2, and nearer the lower-right corner for steeper, leftward-leaning lines.
                /// </summary>
                public Point2d Origin
                {
                    get
                    {
                        var start = Angle <= RhinoMath.HalfPI ?
                            Point2d.Origin :
                            new Point2d(_domain.u_vec.Length, 0.0);
                        var to_from = start.DistanceToSquared(Stroke.From);
                        var to_to = start.DistanceToSquared(Stroke.To);
                        return to_from <= to_to ? Stroke.From : Stroke.To;
                    }
                }

                public double Shift => _grid.Shift;

                public double Offset => _grid.Offset;

                /// <summary>
                /// One dash of the stroke's length followed by a gap that completes the lattice
                /// period, stored negated; for a 1 by 0.5 tile and its diagonal, a 0.5 stroke gives
                /// 0.5 and −0.618.
                /// </summary>
                public double[] Dashes
                {
                    get
                    {
                        var first_dash = Stroke.Length;
                        var second_dash = _grid.Span - first_dash;
                        return new[] { first_dash, -second_dash };
                    }
                }
            }
        }

    }
}
