/*
 * Builds line-type hatch patterns from curves drawn inside a rectangular tile, and also deletes
 * patterns by name and imports them from files. RunCommand loops on an option prompt and
 * dispatches to OptionAdd, OptionDelete or OptionImport. OptionAdd turns the picked curves into
 * straight segments and converts them to millimeters or inches. It then maps them into tile
 * coordinates divided by the tile width, clips them to the tile and wraps each one in a
 * PatternLine. PatternDomain keeps a sorted list of lattice directions through tile corners, and
 * each segment is snapped to the nearest one. That direction's spacing, slide and period become
 * the HatchLine offset and dashes, scaled back by the tile width.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.DialogPanels;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.TestCommands
{
    public class HatchPatternCommand : Rhino.Commands.Command
    {
        /// <summary>
        /// Planar geometry and lattice math that OptionAdd uses to turn tile-space segments into
        /// hatch line parameters.
        /// </summary>
        private static class PatternBuilder
        {
            /// <summary>
            /// Absolute tolerance for IsPointOnLine; it is compared against a cross product, an
            /// area-like quantity, not a distance.
            /// </summary>
            private const double ZeroTol = 0.000005;
            private const int CoordResolution = 16;
            /// <summary>
            /// Starting search extent for model patterns; CalculateSafeAngles tries lattice steps
            /// whose extent on each axis is at most half the target, so with a tile width of 1, u
            /// runs up to 50.
            /// </summary>
            private const double MaxModelDomain = 100;
            /// <summary>
            /// Starting search extent for detail patterns; with a tile width of 1 this allows u up
            /// to 5.
            /// </summary>
            private const double MaxDetailDomain = 10;
            /// <summary>
            /// Expand stops once the target exceeds the base times this; growing by half the base
            /// each time, a model target goes 100, 150, …, 850, so there are at most 15 expansions.
            /// </summary>
            private const int MaxDomainMult = 8;
            private const int RatioResolution = 2;
            /// <summary>
            /// Angle difference in radians under which GetBestAngle accepts the snapped direction
            /// without widening the search (about 0.57 degrees).
            /// </summary>
            private const double AngleCorrRatio = 0.01;
            /// <summary>
            /// Immutable 2D segment whose From always has the lower or equal Y, so Angle reports a
            /// direction in the upper half plane.
            /// </summary>
            public readonly struct Line2d
            {
                internal static double Cross(Point2d a, Point2d b) => a.X * b.Y - a.Y * b.X;

                public readonly Point2d From;
                public readonly Point2d To;
                /// <summary>
                /// Orders endpoints by Y; on equal Y the arguments keep their order, so a
                /// horizontal segment given right to left points left and has Angle π.
                /// </summary>
                public Line2d(Point2d start_p, Point2d end_p)
                {
                    From = start_p.Y <= end_p.Y ? start_p : end_p;
                    To = start_p.Y <= end_p.Y ? end_p : start_p;
                }
                public override string ToString() => string.Format("{{{0}}}, {{{1}}}", From, To);
                public Vector2d Direction => To - From;
                /// <summary>
                /// Counterclockwise from +X; because To.Y is never below From.Y the result lies
                /// between 0 and π, e.g. (0,0)-&gt;(1,1) gives π/4 and (0,0)-&gt;(-1,1) gives 3π/4.
                /// </summary>
                public double Angle
                {
                    get
                    {
                        var angle = Math.Atan2(To.Y - From.Y, To.X - From.X);
                        return angle < 0 ? angle + Math.PI * 2 : angle;
                    }
                }
                public Point2d Center => new Point2d((To.X + From.X) * 0.5, (To.Y + From.Y) * 0.5);
                public double Length
                {
                    get
                    {
                        var dir = Direction;
                        return Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y);
                    }
                }
                /// <summary>
                /// Tests the infinite line through From and To, not just the segment. d is the
                /// absolute cross product of A-C and B-C, which equals segment length times
                /// perpendicular distance, so a length-10 segment tolerates only about 5e-7 of
                /// offset with ZeroTol.
                /// </summary>
                public bool IsPointOnLine(in Point2d point, double tolerance = ZeroTol)
                {
                    Point2d A = this.From;
                    Point2d B = this.To;
                    Point2d C = point;

                    double d = Math.Abs((A.X - C.X) * (B.Y - C.Y) - (A.Y - C.Y) * (B.X - C.X));
                    return d <= tolerance;
                }
                /// <summary>
                /// Intersection of the two infinite lines in determinant form; xdiff and ydiff pack
                /// both lines' x and y extents, and d packs each line's endpoint cross product.
                /// </summary>
                public Point2d? Intersect(Line2d pat_line)
                {
                    var xdiff = new Point2d(this.From.X - this.To.X, pat_line.From.X - pat_line.To.X);
                    var ydiff = new Point2d(this.From.Y - this.To.Y, pat_line.From.Y - pat_line.To.Y);

                    double div = Cross(xdiff, ydiff);
                    // Exactly parallel or coincident lines give a zero determinant and no single
                    // point; nearly parallel lines still return a possibly distant point.
                    if (div == 0) return null;

                    var d = new Point2d(Cross(From, To), Cross(pat_line.From, pat_line.To));

                    var x = Cross(d, xdiff) / div;
                    var y = Cross(d, ydiff) / div;
                    return new Point2d(x, y);
                }
                /// <summary>
                /// Counterclockwise rotation by angle radians about origin, or about (0,0) when
                /// none is given.
                /// </summary>
                static private Point2d Rotate(Point2d point, double angle, Point2d? origin = null)
                {
                    Point2d orig = origin ?? Point2d.Origin;

                    double xDiff = point.X - orig.X;
                    double yDiff = point.Y - orig.Y;

                    return new Point2d(
                        orig.X + (xDiff * Math.Cos(angle) - yDiff * Math.Sin(angle)),
                        orig.Y + (xDiff * Math.Sin(angle) + yDiff * Math.Cos(angle))
                    );
                }
                /// <summary>
                /// Both ends turn about the same pivot and the constructor reorders them by Y, so
                /// the result's From may be this line's rotated To.
                /// </summary>
                public Line2d Rotate(double angle, Point2d? origin = null) => new Line2d(Rotate(this.From, angle, origin), Rotate(this.To, angle, origin));
                /// <summary>
                /// Cohen–Sutherland region bits; a point can be outside one horizontal and one
                /// vertical side at once, e.g. Left|Top.
                /// </summary>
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
                /// Bounds are inclusive: a point exactly on an edge counts as Inside.
                /// </summary>
                private static OutCode IsPointOutside(Point2d point, Interval x, Interval y)
                {
                    OutCode code = OutCode.Inside;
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
                /// Cohen–Sutherland clipping to the rectangle x by y, returning null when no part
                /// lies inside. Example with both intervals 0..1 and segment (-1,0.5)-(0.5,0.5):
                /// the first point is Left, moves to (0,0.5), becomes Inside, and the result is
                /// (0,0.5)-(0.5,0.5).
                /// </summary>
                public Line2d? Clip(Interval x, Interval y)
                {
                    Point2d firstPoint = this.From;
                    Point2d secondPoint = this.To;

                    OutCode firstPointCode = IsPointOutside(firstPoint, x, y);
                    OutCode secondPointCode = IsPointOutside(secondPoint, x, y);

                    while (true)
                    {
                        // Both ends inside: accept, rebuilding through the constructor so the
                        // result is Y-ordered again.
                        if ((firstPointCode | secondPointCode) == OutCode.Inside)
                        {
                            return new Line2d(firstPoint, secondPoint);
                        }

                        // Both ends share an outside side, so the whole segment lies beyond that
                        // edge.
                        if ((firstPointCode & secondPointCode) != OutCode.Inside)
                        {
                            return null;
                        }

                        // The first endpoint is moved first if it is outside; Top and Bottom are
                        // handled before Right and Left, so a corner point may need several
                        // passes.
                        var outsideCode = firstPointCode != OutCode.Inside ? firstPointCode : secondPointCode;
                        double x1 = 0;
                        double y1 = 0;
                        // Divisors are nonzero here: if this point is beyond the top and the other
                        // is not, their Y values differ, and likewise for each other side.
                        if (outsideCode.HasFlag(OutCode.Top))
                        {
                            y1 = y.Max;
                            x1 = firstPoint.X + (secondPoint.X - firstPoint.X) * (y.Max - firstPoint.Y) / (secondPoint.Y - firstPoint.Y);
                        }
                        else if (outsideCode.HasFlag(OutCode.Bottom))
                        {
                            y1 = y.Min;
                            x1 = firstPoint.X + (secondPoint.X - firstPoint.X) * (y.Min - firstPoint.Y) / (secondPoint.Y - firstPoint.Y);
                        }
                        else if (outsideCode.HasFlag(OutCode.Right))
                        {
                            x1 = x.Max;
                            y1 = firstPoint.Y + (secondPoint.Y - firstPoint.Y) * (x.Max - firstPoint.X) / (secondPoint.X - firstPoint.X);
                        }
                        else if (outsideCode.HasFlag(OutCode.Left))
                        {
                            x1 = x.Min;
                            y1 = firstPoint.Y + (secondPoint.Y - firstPoint.Y) * (x.Min - firstPoint.X) / (secondPoint.X - firstPoint.X);
                        }

                        // Replace the moved endpoint and recompute its code so the next pass can
                        // accept, reject or clip again.
                        if (outsideCode == firstPointCode)
                        {
                            firstPoint.X = x1;
                            firstPoint.Y = y1;
                            firstPointCode = IsPointOutside(firstPoint, x, y);
                        }
                        else
                        {
                            secondPoint.X = x1;
                            secondPoint.Y = y1;
                            secondPointCode = IsPointOutside(secondPoint, x, y);
                        }
                    }
                }
            }
            /// <summary>
            /// Base for entries of PatternDomain's direction list; comparing by GridAngle alone
            /// lets List.Sort and BinarySearch order grids by direction.
            /// </summary>
            public abstract class PatternGrid : IComparable<PatternGrid>
            {
                public virtual double GridAngle { get; }
                public virtual double Shift => double.NaN;
                public virtual double Offset => double.NaN;
                public virtual double Span => double.NaN;
                /// <summary>
                /// Grids with equal GridAngle compare as equal, so BinarySearch may return any of
                /// them.
                /// </summary>
                public int CompareTo(PatternGrid other) => GridAngle.CompareTo(other.GridAngle);
            }
            /// <summary>
            /// Probe carrying only an angle, so BinarySearch can look up a direction without
            /// building a full grid.
            /// </summary>
            public class PatternGridKey : PatternGrid
            {
                public PatternGridKey(double angle) => GridAngle = angle;
                public override double GridAngle { get; }
            }

            /// <summary>
            /// One lattice direction: the line from the origin to the corner reached after u_tiles
            /// steps in X and v_tiles in Y. Parallel lines through tile corners repeat across
            /// tiles; Offset is their spacing and Shift how far the pattern slides along the line
            /// from one to the next.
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

                /// <summary>
                /// domain is the tile size; flipped selects the mirror direction (see GridAngle).
                /// When the axis is steeper than the tile diagonal, u and v swap roles so Offset
                /// and Shift measure the angle from the Y axis instead.
                /// </summary>
                public PatternGridInstance(Vector2d domain, double diag_angle, int u_tiles, int v_tiles, bool flipped = false)
                {
                    _domain = domain;
                    _flipped = flipped;
                    _diag_angle = diag_angle;
                    _axis_line = new Line2d(Point2d.Origin, new Point2d(_domain.X * u_tiles, _domain.Y * v_tiles));
                    // Example: tile (2,1) has a diagonal angle of about 0.464; u=v=1 gives the
                    // same angle and keeps u and v, while u=1, v=2 gives about 0.785 and swaps
                    // them.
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
                        // For flipped instances in the swapped frame this angle is negative;
                        // Offset uses its cosine and Shift uses absolute values of its sine and
                        // cosine, so the sign drops out.
                        _angle = _flipped ? _axis_line.Angle - Math.PI / 2 : Math.PI / 2 - _axis_line.Angle;
                        _u_tiles = v_tiles;
                        _v_tiles = u_tiles;
                        _domain_u = _domain.Y;
                        _domain_v = _domain.X;
                    }
                }

                /// <summary>
                /// A grid is usable only when Shift found a tile corner on the neighbouring line;
                /// CalculateSafeAngles drops the others.
                /// </summary>
                public bool IsValid() => !double.IsNaN(Shift);
                /// <summary>
                /// Flipped instances keep the axis angle (0..π/2); the others mirror it to π minus
                /// that, covering both slopes of the same lattice step. A square tile with u=v=1
                /// gives π/4 flipped and 3π/4 otherwise.
                /// </summary>
                public override double GridAngle => _flipped ? _axis_line.Angle : Math.PI - _axis_line.Angle;
                public override double Offset
                {
                    get
                    {
                        // Spacing between neighbouring parallel lattice lines, signed by
                        // _offset_direction; it equals tile area over axis length. For a 1×1 tile
                        // with u=v=1: 1·cos(π/4)/1 ≈ 0.707.
                        if (_angle < Math.PI / 2)
                            return Math.Abs(_domain_v * Math.Cos(_angle) / _u_tiles) * _offset_direction;
                        else
                            return Math.Abs(_domain_u * Math.Sin(_angle) / _v_tiles) * _offset_direction;
                    }
                }
                /// <summary>
                /// Distance along the line from the start of one lattice line to the matching
                /// corner on the next, i.e. how far a HatchLine's dashes slide between rows; NaN
                /// when no corner was found.
                /// </summary>
                public override double Shift
                {
                    get
                    {
                        // Axis-aligned directions need no slide because every line starts on a
                        // tile edge.
                        if (_angle == 0) return 0;
                        // Single-step diagonal: the next line starts one tile over, so the shift
                        // is the tile edge projected onto the line; tile (2,1) gives 2·cos(0.464)
                        // ≈ 1.789.
                        if (_u_tiles == 1 && _v_tiles == 1)
                        {
                            return Math.Abs(_domain_u * Math.Cos(_angle));
                        }
                        var shift = Offset;
                        // (xx, yy) has length |Offset| and is perpendicular to the line from ds0
                        // to ds1, pointing right and down, so offset_line is that line moved onto
                        // its neighbour.
                        var xx = Math.Abs(shift * Math.Sin(_angle));
                        var yy = -Math.Abs(shift * Math.Cos(_angle));
                        var ssv = new Vector2d(xx, yy);
                        var ds0 = Point2d.Origin;
                        var ds1 = new Point2d(_domain_u * _u_tiles, _domain_v * _v_tiles);
                        var ds2 = ds0 + ssv;
                        var ds3 = ds1 + ssv;
                        var offset_line = new Line2d(ds2, ds3);
                        // The first corner found sets the shift as its distance from the start of
                        // the moved line.
                        if (FindGridPointOnLine(in offset_line) is Point2d isp)
                        {
                            var first_diag = offset_line.From.DistanceTo(isp);
                            return first_diag;
                        }
                        return double.NaN;
                    }
                }
                /// <summary>
                /// The dash pattern repeats after the axis length, e.g. √5 ≈ 2.236 for tile (2,1)
                /// with u=v=1.
                /// </summary>
                public override double Span => _axis_line.Length;
                /// <summary>
                /// Returns the first corner (i·domain_u, j·domain_v), in loop order over the
                /// u_tiles by v_tiles block, that IsPointOnLine accepts, else null; the corner may
                /// lie beyond offset_line's ends since the test uses the infinite line.
                /// </summary>
                private Point2d? FindGridPointOnLine(in Line2d offset_line)
                {
                    for (int i = 0; i < _u_tiles; ++i)
                    {
                        for (int j = 0; j < _v_tiles; j++)
                        {
                            var start_p = new Point2d(_domain_u * i, _domain_v * j);
                            if (offset_line.IsPointOnLine(start_p, ZeroTol))
                            {
                                return start_p;
                            }
                        }
                    }
                    return null;
                }
            }

            /// <summary>
            /// Tile description plus the sorted list of usable lattice directions; GetBestAngle
            /// snaps a segment angle to one of them, widening the search when allowed.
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

                /// <summary>
                /// Corners may come in any order; they are normalized so _bounds is non-negative.
                /// model_pattern picks the search extent and expandable lets GetBestAngle grow it.
                /// </summary>
                public PatternDomain(double start_u, double start_v, double end_u, double end_v, bool model_pattern, bool expandable)
                {
                    _origin = new Point2d(Math.Min(start_u, end_u), Math.Min(start_v, end_v));
                    _corner = new Point2d(Math.Max(start_u, end_u), Math.Max(start_v, end_v));
                    _bounds = _corner - _origin;

                    // A zero width or height makes the diagonal and every lattice direction
                    // degenerate, so construction throws.
                    if (IsZero()) { throw new Exception("Can not process zero domain."); }

                    u_vec = new Vector2d(_bounds.X, 0);
                    v_vec = new Vector2d(0, _bounds.Y);

                    if (model_pattern) { _max_domain = MaxModelDomain; }
                    else { _max_domain = MaxDetailDomain; }

                    _expandable = expandable;
                    _target_domain = _max_domain;

                    diagonal = new Line2d(Point2d.Origin, new Point2d(_bounds.X, _bounds.Y));

                    CalculateSafeAngles();
                }
                private bool IsZero() => _bounds.X == 0 || _bounds.Y == 0;
                private List<PatternGrid> _safe_angles;

                /// <summary>
                /// Rebuilds _safe_angles from scratch for the current _target_domain; Expand calls
                /// it again after each increase.
                /// </summary>
                private void CalculateSafeAngles()
                {
                    int u_index = 1;
                    int v_index = 1;

                    // Five seeds: horizontal in both mirrors (0 and π), the single-tile diagonal
                    // in both mirrors, and vertical (π/2).
                    _safe_angles = new List<PatternGrid>
                    {
                        new PatternGridInstance(_bounds, diagonal.Angle, u_index, 0),
                        new PatternGridInstance(_bounds, diagonal.Angle, u_index, 0, true),

                        new PatternGridInstance(_bounds, diagonal.Angle, u_index, v_index),
                        new PatternGridInstance(_bounds, diagonal.Angle, u_index, v_index, true),

                        new PatternGridInstance(_bounds, diagonal.Angle, 0, v_index),
                    };

                    // Directions are keyed by v/u rounded to three decimals so multiples such as
                    // (2,2) or (3,6) are not added twice; 1 is pre-marked because the seeds
                    // already hold the 1:1 diagonal.
                    var used_ratio = new HashSet<double> { 1 };

                    // With a tile of width 1, height 0.5 and target 100, u runs 1..50 and v runs
                    // 1..100.
                    while (_bounds.X * u_index <= _target_domain * 0.5)
                    {
                        v_index = 1;
                        while (_bounds.Y * v_index <= _target_domain * 0.5)
                        {
                            // Rounding also merges distinct ratios that agree to three decimals;
                            // the first one found wins.
                            double ratio = Math.Round(v_index / (double)u_index, 3);
                            if (!used_ratio.Contains(ratio))
                            {
                                var test1 = new PatternGridInstance(_bounds, diagonal.Angle, u_index, v_index);
                                // Both mirrors must give a valid Shift, so the list stays
                                // symmetric about π/2.
                                if (test1.IsValid())
                                {
                                    var test2 = new PatternGridInstance(_bounds, diagonal.Angle, u_index, v_index, true);
                                    if (test2.IsValid())
                                    {
                                        _safe_angles.Add(test1);
                                        _safe_angles.Add(test2);
                                        used_ratio.Add(ratio);
                                    }
                                }
                            }
                            ++v_index;
                        }
                        ++u_index;
                    }
                    // Sorting by GridAngle is required by the BinarySearch in GetGridParams.
                    _safe_angles.Sort();
                }
                /// <summary>
                /// Grows the target by half the base maximum and rebuilds the list; returns false
                /// unchanged once the target already exceeds MaxDomainMult times the base, as with
                /// 850 against 800.
                /// </summary>
                private bool Expand()
                {
                    if (_target_domain > _max_domain * MaxDomainMult)
                        return false;
                    _target_domain += _max_domain / 2.0;
                    CalculateSafeAngles();
                    return true;
                }
                /// <summary>
                /// Nearest listed direction to axis_angle by absolute angle difference.
                /// </summary>
                private PatternGrid GetGridParams(double axis_angle)
                {
                    var index = _safe_angles.BinarySearch(new PatternGridKey(axis_angle));

                    if (index >= 0)
                        return _safe_angles[index];

                    // A negative result is the complement of the insertion point, the first larger
                    // angle. Example: list 0, 0.785, 1.571 and axis 0.7 give index 1, differences
                    // 0.7 and 0.085, so the entry at 0.785 wins.
                    if (index < 0) index = ~index;
                    // At or past the last slot the last entry is returned directly.
                    if (index >= _safe_angles.Count - 1)
                        return _safe_angles[_safe_angles.Count - 1];

                    var angle_sub = axis_angle - _safe_angles[index - 1].GridAngle;
                    var angle_add = _safe_angles[index].GridAngle - axis_angle;

                    // Ties go to the larger angle.
                    if (angle_sub < angle_add)
                        return _safe_angles[index - 1];
                    return _safe_angles[index];
                }
                private double GetRequiredCorrection(double axis_angle) { return Math.Abs(axis_angle - GetGridParams(axis_angle).GridAngle); }
                /// <summary>
                /// When expandable, keeps enlarging the search until the nearest direction is
                /// within AngleCorrRatio or Expand refuses; each expansion rebuilds the whole list.
                /// </summary>
                public PatternGrid GetBestAngle(double axis_angle)
                {
                    if (_expandable)
                        while (GetRequiredCorrection(axis_angle) >= AngleCorrRatio)
                            if (!Expand()) break;
                    return GetGridParams(axis_angle);
                }
            }
            /// <summary>
            /// One hatch line built from a clipped segment: its direction snapped to the lattice, a
            /// base point on it, and the row offset, shift and dashes of the chosen grid.
            /// </summary>
            public class PatternLine
            {
                private readonly PatternDomain _domain;
                private readonly PatternGrid _grid;
                private readonly Line2d Stroke;
                /// <summary>
                /// GetBestAngle may expand the shared domain, so later segments search the larger
                /// list too. The stroke turns about its center onto the snapped angle, keeping
                /// length and midpoint.
                /// </summary>
                public PatternLine(PatternDomain pat_domain, in Line2d line)
                {
                    _domain = pat_domain;
                    _grid = _domain.GetBestAngle(line.Angle);
                    Stroke = line.Rotate(this.Angle - line.Angle, line.Center);
                }
                public double Angle => _grid.GridAngle;
                /// <summary>
                /// The stroke end nearest the tile's lower-left corner for directions up to π/2,
                /// otherwise the end nearest the lower-right corner.
                /// </summary>
                public Point2d Origin
                {
                    get
                    {
                        var original = this.Angle <= Math.PI / 2 ? Point2d.Origin : new Point2d(_domain.u_vec.Length, 0);
                        var dst1 = original.DistanceToSquared(this.Stroke.From);
                        var dst2 = original.DistanceToSquared(this.Stroke.To);
                        return dst1 <= dst2 ? this.Stroke.From : this.Stroke.To;
                    }
                }
                public double Shift => _grid.Shift;
                public double Offset => _grid.Offset;
                /// <summary>
                /// One dash of the stroke length, then a gap filling the rest of Span; a stroke of
                /// 0.5 on a span of 2.236 gives { 0.5, -1.736 }, the negative entry being the gap.
                /// </summary>
                public double[] Dashes
                {
                    get
                    {
                        var len = Stroke.Length;
                        return new[] { len, -(_grid.Span - len) };
                    }
                }
            }
        }
        public override string EnglishName => "HatchPattern";
        /// <summary>
        /// Repeats the option prompt until Enter or cancel; each option runs its handler and the
        /// prompt returns, so several actions fit in one run. Handler results do not change the
        /// command result.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var go = new GetOption();
            go.SetCommandPrompt(Localization.LocalizeString("Choose hatch pattern option", 2852));
            go.AcceptNothing(true);
            var add_index = go.AddOption(Localization.LocalizeCommandOptionName("Add", 2862));
            var delete_index = go.AddOption(Localization.LocalizeCommandOptionName("Delete", 2863));
            var import_index = go.AddOption(Localization.LocalizeCommandOptionName("Import", 2864));
            GetResult get_result = go.Get();
            while (go.CommandResult() == Result.Success)
            {
                switch (get_result)
                {
                    case GetResult.Nothing:
                        return Result.Success;
                    case GetResult.Option:
                        var option = go.Option();
                        if (option != null)
                        {
                            if (option.Index == add_index) OptionAdd(doc, mode);
                            else if (option.Index == delete_index) OptionDelete(doc, mode);
                            else if (option.Index == import_index) OptionImport(doc, mode);
                            else return Result.Failure;
                        }
                        break;
                }
                get_result = go.Get();
            }
            return go.CommandResult();
        }
        /// <summary>
        /// Takes the tile rectangle and curves, converts them to tile-normalized segments, builds
        /// one HatchLine per segment, asks for a name, then adds or replaces the document pattern
        /// and makes it current.
        /// </summary>
        private Result OptionAdd(RhinoDoc doc, RunMode mode)
        {
            Plane plane;
            double scale;
            var ltol = 0.001;
            // Polyline conversion tolerances: 0.001 (multiplied by the tile width below) and 6
            // degrees.
            var atol = RhinoMath.ToRadians(6);

            // factor converts document units into the millimeters or inches the pattern is stored
            // in.
            var unit_system = GetUnitSystem(doc, out var factor);
            var get_result = RhinoGet.GetRectangle(Localization.LocalizeString("Pattern tile rectangle", 2853), out var pts);
            if (get_result != Result.Success) return get_result;

            // Page layout space yields a drafting pattern, any other space a model pattern.
            bool is_model = doc.ActiveSpace != ActiveSpace.PageActive;
            // pts[0] is the origin and pts[1], pts[3] its neighbouring corners, giving the tile's
            // X and Y directions.
            var origin = pts[0];
            var vec_u = pts[1] - pts[0];
            var vec_v = pts[3] - pts[0];

            plane = new Plane(origin, vec_u, vec_v);
            var domain = new Rectangle3d(plane, vec_u.Length * factor, vec_v.Length * factor);
            // scale is the tile width in target units; a 20 × 10 mm tile with factor 1 gives scale
            // 20, target_u 1 and target_v 0.5.
            scale = Math.Max(domain.X.Length, domain.X.Length);

            double target_u = domain.X.Length / scale;
            double target_v = domain.Y.Length / scale;

            // Scaling about the tile origin moves picked geometry into target units before plane
            // coordinates are read.
            Transform tansf = Transform.Scale(plane.Origin, factor);

            get_result = RhinoGet.GetMultipleObjects(Localization.LocalizeString("Select curves to define the pattern", 2854), false, ObjectType.Curve, out var objs);
            if (get_result != Result.Success) return get_result;

            var selected_curves = new List<Line>();

            // Each curve is flattened onto the tile plane and made a polyline; results that are
            // not PolylineCurve, including null, are dropped by OfType.
            foreach (var pcrv in (from x in objs select Curve.ProjectToPlane(x.Curve(), plane).ToPolyline(ltol * scale, atol, 0, 0)).OfType<PolylineCurve>())
            {
                var polyline = pcrv.ToPolyline();
                for (int i = 0; i < polyline.SegmentCount; ++i)
                {
                    var crv_line = polyline.SegmentAt(i);

                    // Very short segments are skipped; this length is in document units, since
                    // tansf is applied later.
                    if (crv_line.Length < ltol) continue;

                    selected_curves.Add(crv_line);
                }
            }

            if (selected_curves.Count == 0) return Result.Failure;

            var transformed_lines = new List<PatternBuilder.Line2d>(selected_curves.Count);
            foreach (var selected_line in selected_curves)
            {
                var line = selected_line;
                line.Transform(tansf);

                plane.ClosestParameter(line.From, out var u0, out var v0);
                plane.ClosestParameter(line.To, out var u1, out var v1);
                // Plane parameters give tile coordinates in target units; dividing by scale
                // normalizes them and clipping keeps the part inside the tile, dropping segments
                // fully outside.
                var line2d = new PatternBuilder.Line2d(new Point2d(u0, v0) / scale, new Point2d(u1, v1) / scale).Clip(new Interval(0, target_u), new Interval(0, target_v));
                if (line2d is PatternBuilder.Line2d line_crv)
                    transformed_lines.Add(line_crv);
            }
            // Built once and shared by every line, always as a model-type, expandable domain.
            var pat_domain = new PatternBuilder.PatternDomain(0, 0, target_u, target_v, true, true);

            var rhino_hatch_lines = new List<HatchLine>();

            foreach (var l in transformed_lines)
            {
                var pl = new PatternBuilder.PatternLine(pat_domain, in l);
                // Offset and Shift form the HatchLine's row-to-row vector; positions and lengths
                // are multiplied by scale to return to target units, while the angle stays as is.
                var hatch_line = new HatchLine { Angle = pl.Angle, BasePoint = new Point2d(pl.Origin.X, pl.Origin.Y) * scale, Offset = new Vector2d(-pl.Shift, pl.Offset) * scale };
                hatch_line.SetDashes(from x in pl.Dashes select x * scale);
                rhino_hatch_lines.Add(hatch_line);
            }
            var model_name = is_model ? "Model" : "Drafting";
            var pattern_name = model_name + " Pattern";

            int hatch_index = 1;
            // Finds the first unused default name "Model Pattern N" or "Drafting Pattern N",
            // counting from 1.
            while (doc.HatchPatterns.FindName(string.Format("{0} {1}", pattern_name, hatch_index)) != null) { hatch_index++; }

            pattern_name = string.Format("{0} {1}", pattern_name, hatch_index);

            get_result = GetPatternName(doc, mode, ref pattern_name);
            if (get_result != Result.Success) return get_result;

            var hatch_pattern = doc.HatchPatterns.FindName(pattern_name);
            if (hatch_pattern != null)
            {
                bool response = false;
                var prompt = string.Format(Localization.LocalizeString("The \"{0}\" hatch pattern already exists. Do you want to replace it? ", 2855), pattern_name);
                // Defaults to No; declining leaves the pattern unchanged and returns the prompt's
                // result, which is Success when the user answered No.
                get_result = RhinoGet.GetBool(prompt, false, Localization.LocalizeString("No", 2856), Localization.LocalizeString("Yes", 2857), ref response);
                if (get_result != Result.Success || !response)
                {
                    return get_result;
                }
            }
            else { hatch_pattern = new HatchPattern { Name = pattern_name }; }
            hatch_pattern.FillType = HatchPatternFillType.Lines;
            hatch_pattern.SetHatchLines(rhino_hatch_lines);
            hatch_pattern.PatternUnitSystem = unit_system;
            hatch_pattern.AlwaysModelDistances = is_model;

            int index = -1;
            bool rc = false;
            // A pattern with a negative Index is added to the table; otherwise the entry at its
            // index is modified.
            if (hatch_pattern.Index < 0)
            {
                index = doc.HatchPatterns.Add(hatch_pattern);
                rc = index >= 0;
            }
            else
            {
                index = hatch_pattern.Index;
                rc = doc.HatchPatterns.Modify(hatch_pattern, hatch_pattern.Index, false);
            }
            // Only a successful add or modify makes the pattern current.
            if (rc)
                doc.HatchPatterns.CurrentHatchPatternIndex = index;
            return rc ? Result.Success : Result.Failure;
        }
        /// <summary>
        /// Storage units are millimeters for metric documents and inches otherwise; factor is
        /// meters per document unit divided by meters per storage unit, so a meter document gives 1
        /// / 0.001 = 1000.
        /// </summary>
        private static UnitSystem GetUnitSystem(RhinoDoc doc, out double factor)
        {
            var model = doc.ActiveSpace != ActiveSpace.PageActive;
            var unit_system = model ? doc.ModelUnitSystem : doc.PageUnitSystem;
            double scale = 1.0;
            // Custom units report their scale through GetCustomUnitSystem; the returned name is
            // ignored.
            if (unit_system == UnitSystem.CustomUnitSystem)
            {
                doc.GetCustomUnitSystem(model, out string name, out scale);
            }
            else
                scale = RhinoMath.MetersPerUnit(unit_system);

            unit_system = doc.IsMetricUnitSystem(model) ? UnitSystem.Millimeters : UnitSystem.Inches;

            var target_scale = RhinoMath.MetersPerUnit(unit_system);
            factor = scale / target_scale;
            return unit_system;
        }
        /// <summary>
        /// Prompts for a name with no default, so Enter is not accepted, then deletes that pattern;
        /// an unknown name prints a message and fails.
        /// </summary>
        private Result OptionDelete(RhinoDoc doc, RunMode mode)
        {
            string name = null;
            var rc = GetPatternName(doc, mode, ref name);
            if (rc != Result.Success) return rc;
            var pattern = doc.HatchPatterns.FindName(name);
            if (pattern != null)
            {
                // Passes whether the command runs as a script to Delete.
                if (!doc.HatchPatterns.Delete(pattern, mode == RunMode.Script))
                    return Result.Failure;
            }
            else
            {
                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("The hatch pattern \"{0}\" does not exists.", 2858), name));
                return Result.Failure;
            }
            return Result.Success;
        }
        /// <summary>
        /// Reads all patterns from a file; interactively a dialog lets the user tick which ones to
        /// keep. Each is added, or when Add returns a negative index it modifies the document
        /// pattern with that name.
        /// </summary>
        private Result OptionImport(RhinoDoc doc, RunMode mode)
        {
            Result rc = GetExistingFilePath(doc, mode, Localization.LocalizeString("Name of the file to import", 2859), false, out string path);
            if (rc != Result.Success) return rc;
            var hatches = HatchPattern.ReadFromFile(path, mode == RunMode.Script);
            if (hatches is null)
            {
                return Result.Failure;
            }
            if (mode == RunMode.Interactive)
            {
                var hatch_dialog = new HatchImportUi(hatches);
                rc = hatch_dialog.ShowModal(RhinoEtoApp.MainWindow);

                if (rc != Result.Success) return rc;
                // Only the ticked rows of the dialog remain.
                hatches = (from x in hatch_dialog.HatchCollection where x.Checked select x.HatchPattern).ToArray();
            }
            foreach (var hatch in hatches)
            {
                int index = doc.HatchPatterns.Add(hatch);
                // The outcome of Modify does not affect the Success returned below.
                if (index < 0)
                {
                    // The hatch already exists in the document. Need to replace it.
                    var existing_hatch = doc.HatchPatterns.FindName(hatch.Name);
                    if (existing_hatch != null)
                        doc.HatchPatterns.Modify(hatch, existing_hatch.Index, mode == RunMode.Script);
                }
            }
            return Result.Success;
        }
        /// <summary>
        /// Gets a path typed at the prompt or picked through Browse in an Eto open dialog filtered
        /// to .pat and .3dm files.
        /// </summary>
        private static Result GetExistingFilePath(RhinoDoc doc, RunMode mode, string prompt, bool acceptNothing, out string filePath)
        {
            using GetString gs = new GetString();
            filePath = null;

            gs.SetCommandPrompt(prompt);
            gs.AcceptNothing(acceptNothing);

            gs.AddOption(Localization.LocalizeString("Browse", 2860));

            // Results other than a string or the option, such as cancel or Enter, fall through to
            // the prompt's command result with filePath still null.
            switch (gs.Get())
            {
                case GetResult.String:
                    filePath = gs.StringResult();
                    break;

                // The dialog decides the result: anything but OK is Cancel.
                case GetResult.Option:

                    var dialog = new Eto.Forms.OpenFileDialog
                    {
                        MultiSelect = false,
                        Title = Localization.LocalizeString("Import Hatch Pattern", 1825),
                        Filters =
                        {
                          new FileFilter(Localization.LocalizeString("Supported Files (*.*)",1798),
                              Localization.LocalizeString("*.pat",1828),Localization.LocalizeString("*.3dm",1801)),
                          new FileFilter(Localization.LocalizeString("Rhino 3D Models (*.3dm)",1793),
                              Localization.LocalizeString("*.3dm",1794)),
                          new FileFilter(Localization.LocalizeString("Hatch Pattern Files (*.pat)",1826),
                              Localization.LocalizeString("*.pat",1827))
                        }
                    };

                    var response = dialog.ShowDialog(RhinoEtoApp.MainWindowForDocument(doc));
                    if (response != DialogResult.Ok)
                        return Result.Cancel;

                    filePath = dialog.FileName;
                    return Result.Success;
            }
            return gs.CommandResult();
        }
        /// <summary>
        /// A non-null incoming patternName is a default that Enter keeps. Interactive runs read
        /// with GetLiteralString, scripts with Get. Only Cancel returns Cancel; any other result
        /// returns Success and changes patternName only when a string was entered.
        /// </summary>
        private static Result GetPatternName(RhinoDoc doc, RunMode mode, ref string patternName)
        {
            var gs = new GetString();
            gs.AcceptNothing(patternName != null);
            gs.SetCommandPrompt(Localization.LocalizeString("Hatch pattern name", 2861));
            GetResult rc = mode == RunMode.Interactive ? gs.GetLiteralString() : gs.Get();
            switch (rc)
            {
                case GetResult.Cancel:
                    return Result.Cancel;
                case GetResult.String:
                    patternName = gs.StringResult();
                    break;
            }
            return Result.Success;
        }
    }
}
