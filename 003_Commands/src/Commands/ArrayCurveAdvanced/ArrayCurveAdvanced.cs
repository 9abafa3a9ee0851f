/*
 * Computes transforms that place copies of a block definition or a geometry array along a drive
 * curve, either over a span or on seams between existing members. Public entry points reject
 * missing input and hand off to Compute or ComputeBetween. Those install the cancellation callback
 * and refresh the cached bounding box, orientation object and curve. ComputeCore then either
 * splits the curve at G1 kinks and shares members among segments, or places over one span; each
 * member combines curve frame, interpolated scale and alignment. All state is static and is read
 * by later calls and the public getters, and several steps write Spacing back into the caller's
 * parameters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.Display;

namespace Commands.Commands.ArrayCurveAdvanced
{
    /// <summary>
    /// Every member is static, so the fields below act as shared state. Each compute call
    /// overwrites the curve, bounding box, travel direction and member parameters left by the
    /// previous one, and helpers such as TryGetPlacementFrame read whatever the last call stored.
    /// </summary>
    public class ArrayCurveAdvanced
    {
        // Persistent cache between calls keyed by instance id and geometry signature.
        private static BoundingBox m_cached_bounding_box;
        /// <summary>
        /// Identifies the source behind the cached box. CacheBoundingBox rebuilds the box only when
        /// the source switches between block and geometry array, the block id changes, or a
        /// different array reference arrives; arrays are compared by reference, not by content.
        /// </summary>
        private static Guid m_last_block_id = System.Guid.Empty;
        private static Rhino.Geometry.GeometryBase[] m_last_geometries = Array.Empty<Rhino.Geometry.GeometryBase>();
        /// <summary>
        /// Set by GetOrientationObject at the start of each computation. SubD and Brep inputs are
        /// stored as meshes so SampleGeometryNormal can query a closest-point normal. It is null
        /// when no orientation object was given, and then the ObjectNormal mode leaves the curve
        /// frame unchanged.
        /// </summary>
        private static GeometryBase m_orientation_object;
        /// <summary>
        /// Drive curve of the current computation. ComputeCore and ComputeBetween assign it before
        /// any placement, and PlaceMembers, AddPlacedMember, the relaxed placement loop and
        /// ResolveClosedCurveSeam read it instead of taking it as an argument.
        /// </summary>
        private static Curve m_curve;
        /// <summary>
        /// Unit direction members travel in, used by MemberWidth and MaxTravelWidth in the in-place
        /// alignment modes. Only ComputeCore refreshes it; ComputeBetween leaves the value from the
        /// previous run.
        /// </summary>
        private static Vector3d m_travel_dir = Vector3d.XAxis;

        // Cache whether the last compute used a block instance, not the GeometryBase array
        private static bool m_last_cache_was_block;
        private static double m_cached_native_max = 1.0;

        // Cooperative cancellation callback and its poll counter.
        private static Func<bool> m_cancel;
        /// <summary>
        /// Counts Cancelled calls since the computation started. It is reset to zero alongside
        /// m_cancel, so the first callback poll of each run comes after 2048 checks.
        /// </summary>
        private static int m_cancel_tick;

        /// <summary>
        /// Upper bound on members per placement call; both requested counts and the automatic
        /// growth loops are clamped to it.
        /// </summary>
        private const int MaxMembers = 100000;

        /// <summary>
        /// Gets the curve parameters at which each array member was placed during the last computation.
        /// </summary>
        public static System.Collections.Generic.IReadOnlyList<double> LastMemberParameters => m_member_params;

        /// <summary>
        /// Returns the geometry-local anchor the array placement pivots about — the point that ends up
        /// on the drive curve when the array is built. When <see cref="ArrayCurveAdvancedParameters.OrientFromBoundingBoxCenter"/>
        /// is on, this is the bounding-box center (the point ArrayCurveAdvanced aligns to the curve); otherwise it is the geometry
        /// origin. Lets callers (e.g. preview wireframes) frame themselves relative to the actual placed
        /// geometry instead of the raw block/object origin.
        /// </summary>
        public static Point3d LastPlacementAnchor(ArrayCurveAdvancedParameters parameters)
        {
            // The anchor is the box center only when bounding-box-center orientation is on and a
            // valid box is cached from the last computation; every other case answers with the
            // world origin.
            if (parameters == null || !parameters.OrientFromBoundingBoxCenter || !m_cached_bounding_box.IsValid)
                return Point3d.Origin;

            // ComputeAlignment returns a pure translation, or the identity when the shift is
            // negligible, so its translation column is the whole shift. Example: box center
            // (2,3,1) with unset alignment modes and no rotation gives a translation of
            // (-2,-3,-1), so the anchor is (2,3,1). An identity result gives an anchor at the
            // origin.
            Transform alignment = ComputeAlignment(parameters);
            // ComputeAlignment yields -bboxCenter + offsets; the pivot is that negated.
            return new Point3d(-alignment.M03, -alignment.M13, -alignment.M23);
        }

        /// <summary>
        /// Arrays a block definition along the curve. A null definition, or a null or invalid
        /// curve, gives an empty list without touching any cached state. Otherwise the result is
        /// whatever Compute returns, which is also empty on cancellation.
        /// </summary>
        public static IEnumerable<Transform> ComputeArray(
            Curve driveCurve,
            InstanceDefinition instanceDef,
            ArrayCurveAdvancedParameters parameters,
            GeometryBase orientationBase,
            Func<bool> cancelRequested = null)
        {
            if (instanceDef == null) return new List<Transform>();
            if (driveCurve == null || !driveCurve.IsValid)
                return new List<Transform>();
            return Compute(driveCurve, null, instanceDef, parameters, orientationBase, cancelRequested);
        }

        /// <summary>
        /// Same as the block overload but for loose geometry. A null or empty array returns an
        /// empty list before the curve is checked, and the array reference becomes the bounding-box
        /// cache key.
        /// </summary>
        public static IEnumerable<Transform> ComputeArray(
            Curve driveCurve,
            Rhino.Geometry.GeometryBase[] geometries,
            ArrayCurveAdvancedParameters parameters,
            GeometryBase orientationBase,
            Func<bool> cancelRequested = null)
        {
            if (geometries == null || geometries.Length == 0) return new List<Transform>();
            if (driveCurve == null || !driveCurve.IsValid) return new List<Transform>();
            return Compute(driveCurve, geometries, null, parameters, orientationBase, cancelRequested);
        }

        /// <summary>
        /// Places new members on the seams between existing members whose curve parameters are
        /// given. Only the geometry array is checked here; the curve and the reference list are
        /// validated inside ComputeBetween.
        /// </summary>
        public static IEnumerable<Transform> ComputeArrayBetween(
            Curve driveCurve,
            Rhino.Geometry.GeometryBase[] geometries,
            IReadOnlyList<double> referenceParams,
            ArrayCurveAdvancedParameters parameters,
            GeometryBase orientationBase = null,
            Func<bool> cancelRequested = null)
        {
            if (geometries == null || geometries.Length == 0) return new List<Transform>();
            return ComputeBetween(driveCurve, geometries, null, referenceParams, parameters, orientationBase, cancelRequested);
        }

        /// <summary>
        /// Block variant of the seam placement; a null definition returns an empty list, and all
        /// other validation happens in ComputeBetween.
        /// </summary>
        public static IEnumerable<Transform> ComputeArrayBetween(
            Curve driveCurve,
            InstanceDefinition instanceDef,
            IReadOnlyList<double> referenceParams,
            ArrayCurveAdvancedParameters parameters,
            GeometryBase orientationBase = null,
            Func<bool> cancelRequested = null)
        {
            if (instanceDef == null) return new List<Transform>();
            return ComputeBetween(driveCurve, null, instanceDef, referenceParams, parameters, orientationBase, cancelRequested);
        }

        /// <summary>
        /// Shared body of both seam overloads; it needs a valid curve and at least two reference
        /// parameters. Unlike ComputeCore it leaves m_travel_dir and m_member_params untouched and
        /// applies no spacing logic. It builds one transform per seam that maps to a curve
        /// parameter, each scaled by its position in the seam list.
        /// </summary>
        private static IEnumerable<Transform> ComputeBetween(
            Curve driveCurve,
            Rhino.Geometry.GeometryBase[] geometries,
            InstanceDefinition instanceDef,
            IReadOnlyList<double> referenceParams,
            ArrayCurveAdvancedParameters parameters,
            GeometryBase orientationBase,
            Func<bool> cancelRequested)
        {
            var result = new List<Transform>();
            if (driveCurve == null || !driveCurve.IsValid) return result;
            if (referenceParams == null || referenceParams.Count < 2) return result;

            // The callback is installed before any EvaluateScaleTriple call, because that is where
            // Cancelled is polled. The finally block clears it, so a later call made without a
            // callback never polls a stale one.
            m_cancel = cancelRequested;
            m_cancel_tick = 0;
            try
            {
                // Orientation object, curve and bounding box must all be set before
                // ComputeAlignment and CalculatePlacementTransform run, since both read the static
                // fields rather than taking arguments.
                GetOrientationObject(orientationBase);
                m_curve = driveCurve;
                CacheBoundingBox(geometries, instanceDef);

                // Unlike the span placements, alignment here is applied whenever the box is valid,
                // whatever OrientFromBoundingBoxCenter says; ComputeAlignment itself adds the
                // center shift only when that flag is on.
                Transform alignment = m_cached_bounding_box.IsValid ? ComputeAlignment(parameters) : Transform.Identity;

                List<double> seamArcs = ComputeSeamArcs(driveCurve, referenceParams, parameters);

                for (int i = 0; i < seamArcs.Count; i++)
                {
                    // A seam whose arclength has no curve parameter is skipped, but the loop index
                    // still drives the scale fraction, so the remaining members keep the scales
                    // they would have had.
                    if (!driveCurve.LengthParameter(seamArcs[i], out double t)) continue;

                    // The scale fraction runs evenly from 0 to 1 over the seam list. Example: five
                    // seams give 0, 0.25, 0.5, 0.75 and 1; a single seam gets 0.
                    var (sx, sy, sz) = EvaluateScaleTriple(seamArcs.Count <= 1 ? 0.0 : (double)i / (seamArcs.Count - 1), parameters);
                    Transform placement = CalculatePlacementTransform(driveCurve, t, parameters,
                        new Vector3d(sx, sy, sz));
                    Transform scale = BuildScaleTransform(sx, sy, sz);
                    // Rhino composes right to left: the geometry is first shifted by the
                    // alignment, then scaled about the world origin, then mapped into the curve
                    // frame. Changing this order would scale the alignment offset, or move the
                    // scale centre off the anchor.
                    result.Add(placement * scale * alignment);
                }

                return result;
            }
            catch (OperationCanceledException) { return new List<Transform>(); }
            finally { m_cancel = null; }
        }

        /// <summary>
        /// Builds the world-axis scale transform a placement applies for an explicit signed per-axis
        /// scale factor (sign carries the flip direction). Each factor is normalized relative to
        /// the object's cached native size: it is signed-divided by the object width along its own
        /// axis, so a factor equal to that width reproduces the native extent. An axis without an
        /// extent falls back to the largest factor over the object's largest native extent so a
        /// degenerate axis doesn't collapse flat.
        /// </summary>
        private static Transform BuildScaleTransform(double sxAbs, double syAbs, double szAbs)
        {
            // Without a valid box every extent defaults to 1, so the signed factors are used
            // directly as scale factors.
            double ex = 1.0, ey = 1.0, ez = 1.0;
            if (m_cached_bounding_box.IsValid)
            {
                ex = Math.Abs(m_cached_bounding_box.Max.X - m_cached_bounding_box.Min.X);
                ey = Math.Abs(m_cached_bounding_box.Max.Y - m_cached_bounding_box.Min.Y);
                ez = Math.Abs(m_cached_bounding_box.Max.Z - m_cached_bounding_box.Min.Z);
            }
            double eps = Math.Max(RhinoMath.ZeroTolerance, 1e-12);
            double nativeMax = Math.Max(ex, Math.Max(ey, ez));
            if (nativeMax <= eps) nativeMax = 1.0;
            double factorMax = Math.Max(Math.Abs(sxAbs), Math.Max(Math.Abs(syAbs), Math.Abs(szAbs)));
            if (!(factorMax > eps)) factorMax = 1.0;
            // Worked example: a box 2 by 4 by 0 with factors (2, 8, 0.001) has nativeMax 4 and
            // factorMax 8, so fallback is 2. The result is kx 1, ky 2 and kz 2, giving the flat Z
            // axis the largest factor over the largest extent.
            double fallback = factorMax / nativeMax;
            double kx = ex > eps ? sxAbs / ex : fallback;
            double ky = ey > eps ? syAbs / ey : fallback;
            double kz = ez > eps ? szAbs / ez : fallback;
            // A non-finite ratio, such as one from an overflowing factor, falls back to 1 so the
            // transform stays usable.
            if (!RhinoMath.IsValidDouble(kx)) kx = 1.0;
            if (!RhinoMath.IsValidDouble(ky)) ky = 1.0;
            if (!RhinoMath.IsValidDouble(kz)) kz = 1.0;
            // Scaling is about the world origin, which is where the preceding alignment transform
            // leaves the placement anchor.
            return Transform.Scale(Plane.WorldXY, kx, ky, kz);
        }

        // Returns the arclength positions at which seam members should sit.
        //
        // Each reference marks where an existing member sits along the drive curve. Seams go midway
        // between consecutive marks; on an open curve one more seam goes half a gap outside each
        // outermost mark, as long as it stays on the curve.
        private static List<double> ComputeSeamArcs(Curve curve, IReadOnlyList<double> referenceParams, ArrayCurveAdvancedParameters parameters)
        {
            var seamArcs = new List<double>();
            double totalLength = curve.GetLength();
            // A curve with no measurable length yields no seams.
            if (totalLength <= RhinoMath.ZeroTolerance) return seamArcs;

            // Convert each reference parameter to a valid arclength position and clamp to [0, curveLength].
            var rawArcs = new List<double>();
            foreach (double t in referenceParams)
            {
                // Each reference parameter becomes an arclength from the start of the domain. It
                // is clamped into [0, total length], so parameters outside the domain still land
                // on the curve.
                double l = curve.GetLength(new Interval(curve.Domain.Min, t));
                rawArcs.Add(Math.Min(totalLength, Math.Max(0.0, l)));
            }
            // Sorting lets the rest of the method treat the marks as increasing positions,
            // whatever order the caller passed them in.
            rawArcs.Sort();

            // Collapse near-duplicates so coincident references don't spawn a ghost seam.
            double dupThreshold = Math.Max(totalLength * 1e-6, RhinoMath.ZeroTolerance);
            var arcs = new List<double>();
            foreach (double la in rawArcs)
            {
                if (arcs.Count == 0 || la - arcs[arcs.Count - 1] > dupThreshold)
                    arcs.Add(la);
            }

            int n = arcs.Count;
            // Fewer than two distinct marks leave no gap to split, so no seams are produced.
            if (n < 2) return seamArcs;

            // Mean gap between consecutive marks.
            double span = arcs[n - 1] - arcs[0];
            // Example: marks at 10, 30 and 50 give span 40 and pitch 20. Pitch is used only by the
            // closed-curve test below.
            double pitch = span / (n - 1);

            double wrapGap = totalLength - span;
            // The closed branch is taken only when the length outside the marks' span is at most
            // one and a half mean gaps, so marks bunched on one side of a closed curve are treated
            // as open. Example: length 100 with marks at 0, 25, 50 and 75 has span 75, pitch 25
            // and wrapGap 25. That passes, giving seams at 12.5, 37.5, 62.5 and 87.5.
            if (curve.IsClosed && pitch > RhinoMath.ZeroTolerance && wrapGap <= 1.5 * pitch)
            {
                // A closed curve has no outside: the marks already encircle it, so the seams just slot
                // midway between consecutive marks — wrapping back onto the first.
                for (int i = 0; i < n; i++)
                {
                    // The last mark pairs with the first mark shifted by one full length, so the
                    // final seam falls in the wrap-around gap.
                    double nxt = i + 1 < n ? arcs[i + 1] : arcs[0] + totalLength;
                    double pa = 0.5 * (arcs[i] + nxt);
                    // A midpoint past the end wraps back onto the curve, keeping every seam within
                    // [0, length).
                    if (pa >= totalLength) pa -= totalLength;
                    seamArcs.Add(pa);
                }
                return seamArcs;
            }

            // Open / partial curve: seams midway between consecutive marks, plus one half-gap past
            // each outermost mark while that stays on the curve.
            double firstEdgeOff = arcs[0] - 0.5 * (arcs[1] - arcs[0]);
            if (firstEdgeOff >= -RhinoMath.ZeroTolerance) seamArcs.Add(Math.Max(0.0, firstEdgeOff));
            for (int i = 0; i < n - 1; i++) seamArcs.Add(0.5 * (arcs[i] + arcs[i + 1]));
            double lastEdgeOff = arcs[n - 1] + 0.5 * (arcs[n - 1] - arcs[n - 2]);
            // The outer seam uses the last gap, not the mean pitch, and a value a hair beyond the
            // end is clamped to the length.
            if (lastEdgeOff <= totalLength + RhinoMath.ZeroTolerance) seamArcs.Add(Math.Min(totalLength, lastEdgeOff));
            return seamArcs;
        }

        /// <summary>
        /// Wraps ComputeCore with the cancellation callback. A cancellation surfaces as an
        /// OperationCanceledException from EvaluateScaleTriple and turns into an empty list; the
        /// finally block clears the callback in every outcome.
        /// </summary>
        private static IEnumerable<Transform> Compute(
            Curve driveCurve,
            Rhino.Geometry.GeometryBase[] geometries,
            InstanceDefinition instanceDef,
            ArrayCurveAdvancedParameters parameters,
            GeometryBase orientationObject,
            Func<bool> cancelRequested)
        {
            m_cancel = cancelRequested;
            m_cancel_tick = 0;
            try
            {
                return ComputeCore(driveCurve, geometries, instanceDef, parameters, orientationObject);
            }
            catch (OperationCanceledException)
            {
                return new List<Transform>();
            }
            finally
            {
                m_cancel = null;
            }
        }

        /// <summary>
        /// Cooperative cancellation check. Polled from the placement loops; throttled so the hot
        /// loops don't pay for the check, and so the caller's callback is only hit occasionally.
        /// </summary>
        private static bool Cancelled()
        {
            // Reading the field once means the null test and the call use the same delegate.
            // Outside a computation the field is null, so callers such as ScaledSizeAt never
            // trigger cancellation.
            var cb = m_cancel;
            if (cb == null) return false;
            // The mask keeps the low eleven bits, so the callback runs on the 2048th, 4096th and
            // later calls within one run.
            if ((++m_cancel_tick & 0x7FF) != 0) return false; // poll every 2048 iterations
            return cb();
        }

        /// <summary>
        /// Returns the transforms for one span request. After refreshing shared state and adjusting
        /// Spacing, it takes one of two paths. The kink path splits the curve at G1 discontinuities
        /// and shares members among segments. The single-span path places over the arclength
        /// between StartLocation and EndLocation and is the only one that records member
        /// parameters.
        /// </summary>
        private static IEnumerable<Transform> ComputeCore(
            Curve driveCurve,
            Rhino.Geometry.GeometryBase[] geometries,
            InstanceDefinition instanceDef,
            ArrayCurveAdvancedParameters parameters,
            GeometryBase orientationObject)
        {
            var result = new List<Transform>();

            if (driveCurve == null) return result;

            // Refreshing the orientation object on every run means a null orientation input clears
            // the one left by an earlier run.
            GetOrientationObject(orientationObject);

            // only the single-span path records member parameters
            m_member_params = null;

            m_curve = driveCurve;

            if (m_curve == null) return result;

            // The box must be cached before the travel direction and width checks below, which
            // read its center and extents.
            CacheBoundingBox(geometries, instanceDef);

            Point3d anchor = m_cached_bounding_box.IsValid ? m_cached_bounding_box.Center : Point3d.Origin;
            // The travel direction depends on the anchor, so it is computed once per run from the
            // box center, or the world origin without a box, and reused by every width
            // calculation.
            m_travel_dir = CurveTravelDirection(m_curve, anchor, parameters);

            // Keeps each member-plus-gap step from being vanishingly small relative to the curve.
            // These writes change the caller's parameters object, so the adjusted Spacing persists
            // after the call.
            if (m_cached_bounding_box.IsValid)
            {
                double wx = Math.Abs(m_cached_bounding_box.Max.X - m_cached_bounding_box.Min.X);
                double wy = Math.Abs(m_cached_bounding_box.Max.Y - m_cached_bounding_box.Min.Y);
                double wz = Math.Abs(m_cached_bounding_box.Max.Z - m_cached_bounding_box.Min.Z);
                const double epsP = RhinoMath.ZeroTolerance;

                // Uses the unscaled box extents, rotated by the rotation-spacing angles when those
                // are enabled, and measures them along the travel direction.
                double maxExtentAlongPath = ObjectWidthAlong(wx, wy, wz, m_travel_dir, parameters);

                bool spacingIsPercentageMode = parameters.SpacingMode == ArrayCurveSpacingMode.Percentage;

                if (maxExtentAlongPath <= epsP)
                {
                    // An object with no extent along the path gets a default step only when
                    // Spacing is not positive: 0.01 in percentage mode, otherwise one hundredth of
                    // the curve length (at least SqrtEpsilon).
                    if (parameters.Spacing <= epsP)
                        parameters.Spacing = spacingIsPercentageMode ? 0.01 : Math.Max(m_curve.GetLength() / 100.0, RhinoMath.SqrtEpsilon);
                }
                else
                {
                    double curveLength = m_curve.GetLength();
                    double epsCurveLen = Math.Max(curveLength / 1000.0, RhinoMath.SqrtEpsilon);

                    // Length of one member plus its gap; percentage spacing is a fraction of the
                    // member's width.
                    double totalGap = maxExtentAlongPath + (spacingIsPercentageMode
                        ? parameters.Spacing * maxExtentAlongPath
                        : parameters.Spacing);

                    // Raises Spacing so width plus gap reaches a thousandth of the curve length.
                    // Example: a curve 500 long gives a minimum of 0.5. Width 0.2 with absolute
                    // spacing 0.1 sums to 0.3, so Spacing becomes 0.3. With percentage spacing 0.5
                    // the sum is also 0.3, and Spacing becomes 0.5 / 0.2 - 1 = 1.5.
                    if (totalGap < epsCurveLen)
                    {
                        if (spacingIsPercentageMode)
                            parameters.Spacing = epsCurveLen / maxExtentAlongPath - 1.0;
                        else
                            parameters.Spacing = epsCurveLen - maxExtentAlongPath;
                    }
                }
            }

            if (parameters.SnapToKinks)
            {
                // Collect all G1 discontinuity (kink) parameters, bracketed by the curve domain.
                var kinkParams = new List<double>();
                double kinkSearchT = m_curve.Domain.Min;
                double curveMax = m_curve.Domain.Max;
                // Each search restarts from the last kink found; the Contains test keeps a
                // repeated parameter from being listed twice.
                while (m_curve.GetNextDiscontinuity(Continuity.G1_continuous, kinkSearchT, curveMax, out double kinkT))
                {
                    if (!kinkParams.Contains(kinkT))
                        kinkParams.Add(kinkT);
                    kinkSearchT = kinkT;
                }

                // Prepend/append curve ends so we always have at least one full segment.
                kinkParams.Insert(0, m_curve.Domain.Min);
                kinkParams.Add(m_curve.Domain.Max);

                // Start and end become arclengths and are ordered, so a reversed request covers
                // the same range. Direction is handled later by the placement routines and the
                // final reversal.
                double startArc = m_curve.GetLength(new Interval(m_curve.Domain.Min, parameters.StartLocation));
                double endArc = m_curve.GetLength(new Interval(m_curve.Domain.Min, parameters.EndLocation));

                double arcStart = Math.Min(startArc, endArc);
                double arcEnd = Math.Max(startArc, endArc);

                // RepeatPerSegment replays the requested range inside every segment.
                // SnapAndDistribute keeps the global range but interpolates scale across it. Any
                // other mode clips the range per segment.
                bool repeatPerSegment = parameters.ArrayCurveKinkMode == ArrayCurveKinkHandlingMode.RepeatPerSegment;
                bool useSnapAndDist = parameters.ArrayCurveKinkMode == ArrayCurveKinkHandlingMode.SnapAndDistribute;

                double globalArcStart = arcStart;
                double globalArcEnd = arcEnd;

                // Finds the segment that contains the start arclength; its bounds become the
                // reference range whose start and end fractions are replayed in every segment.
                if (repeatPerSegment)
                {
                    for (int i0 = 0; i0 < kinkParams.Count - 1; i0++)
                    {
                        double la0 = m_curve.GetLength(new Interval(m_curve.Domain.Min, kinkParams[i0]));
                        double la1 = m_curve.GetLength(new Interval(m_curve.Domain.Min, kinkParams[i0 + 1]));
                        if (arcStart >= la0 - RhinoMath.ZeroTolerance && arcStart <= la1 + RhinoMath.ZeroTolerance)
                        {
                            globalArcStart = la0;
                            globalArcEnd = la1;
                            break;
                        }
                    }
                }

                int numSegments = kinkParams.Count - 1;
                double[] segArcStart = new double[numSegments];
                double[] segArcEnd = new double[numSegments];
                double[] segLength = new double[numSegments];
                double totalArrayedLength = 0.0;

                for (int si = 0; si < numSegments; si++)
                {
                    double paramLo = kinkParams[si];
                    double paramHi = kinkParams[si + 1];
                    double segLo = m_curve.GetLength(new Interval(m_curve.Domain.Min, paramLo));
                    double segHi = m_curve.GetLength(new Interval(m_curve.Domain.Min, paramHi));

                    double effStart;
                    double effEnd;

                    if (repeatPerSegment)
                    {
                        double globalLen = Math.Max(globalArcEnd - globalArcStart, RhinoMath.ZeroTolerance);
                        // Example: a reference segment from arclength 0 to 10 with the request
                        // from 2 to 8 gives fractions 0.2 and 0.8, so a segment from 10 to 30 uses
                        // 14 to 26. Fractions are clamped to [0, 1], so a request running past the
                        // reference segment fills the rest of each segment.
                        double tLoAlign = Math.Max(0.0, Math.Min(1.0, (arcStart - globalArcStart) / globalLen));
                        double tHiAlign = Math.Max(0.0, Math.Min(1.0, (arcEnd - globalArcStart) / globalLen));
                        effStart = segLo + tLoAlign * (segHi - segLo);
                        effEnd = segLo + tHiAlign * (segHi - segLo);
                    }
                    else
                    {
                        // Clipping leaves segments outside the request with an empty or negative
                        // range, which the next lines turn into zero length.
                        effStart = Math.Max(segLo, arcStart);
                        effEnd = Math.Min(segHi, arcEnd);
                    }

                    segArcStart[si] = effStart;
                    segArcEnd[si] = effEnd;

                    double diff = Math.Max(0.0, effEnd - effStart);
                    segLength[si] = diff;
                    totalArrayedLength += diff;
                }

                // The anchor segment receives the first leftover member in DistributeByLength. It
                // is found by comparing the smaller location parameter with the kink parameters,
                // and defaults to the last segment when no range matches.
                int anchorSeg = 0;
                if (numSegments > 0)
                {
                    double normalizedStartLoc = Math.Min(parameters.StartLocation, parameters.EndLocation);
                    for (int si = 0; si < numSegments; si++)
                    {
                        if (normalizedStartLoc >= kinkParams[si] - RhinoMath.ZeroTolerance && normalizedStartLoc < kinkParams[si + 1] - RhinoMath.ZeroTolerance)
                        {
                            anchorSeg = si;
                            break;
                        }
                        if (si == numSegments - 1)
                            anchorSeg = si;
                    }
                }

                int anchorOverhang = 0;
                // On a closed curve, a request covering the whole domain in either direction
                // places a member at both ends of the seam. One extra member is requested here
                // because ResolveClosedCurveSeam later removes the duplicate, leaving ObjectCount
                // members.
                if (parameters.CenterObjectsOnEnds && m_curve.IsClosed)
                {
                    Interval walkDomain = m_curve.Domain;
                    const double walkEps = RhinoMath.ZeroTolerance;
                    bool walking =
                        (Math.Abs(parameters.StartLocation - walkDomain.Min) <= walkEps
                            && Math.Abs(parameters.EndLocation - walkDomain.Max) <= walkEps)
                        || (Math.Abs(parameters.StartLocation - walkDomain.Max) <= walkEps
                            && Math.Abs(parameters.EndLocation - walkDomain.Min) <= walkEps);
                    if (walking)
                        anchorOverhang = 1;
                }

                int[] segedArr0 = null;
                // With centred ends, two touching segments that both hold members each put one on
                // their shared junction, and the duplicate check below removes one of them. Each
                // such junction adds one member to the request. The loop repeats until the count
                // stops changing, or for at most 16 rounds, since adding members can change which
                // segments qualify.
                if (parameters.ObjectCount > 0 && totalArrayedLength > RhinoMath.ZeroTolerance)
                {
                    int iterations0 = 0;
                    int maxIter = 16;
                    int workKount0 = parameters.ObjectCount + anchorOverhang;
                    int prevKount0 = -1;
                    double junctionTol = RhinoMath.SqrtEpsilon;

                    while (workKount0 != prevKount0 && iterations0 < maxIter)
                    {
                        prevKount0 = workKount0;
                        // Shares the working count among segments in proportion to their arrayed
                        // length, giving the first leftover to the anchor segment.
                        segedArr0 = DistributeByLength(workKount0, segLength, totalArrayedLength, anchorSeg);

                        int extraJunctions = 0;
                        if (parameters.CenterObjectsOnEnds)
                            for (int si = 0; si < numSegments - 1; si++)
                                if (segLength[si] > 0.0 && segLength[si + 1] > 0.0
                                    && Math.Abs(segArcEnd[si] - segArcStart[si + 1]) <= junctionTol
                                    && segedArr0[si] >= 2 && segedArr0[si + 1] >= 1)
                                    extraJunctions++;

                        workKount0 = parameters.ObjectCount + extraJunctions + anchorOverhang;
                        iterations0++;
                    }
                }

                // When no count was distributed (ObjectCount not positive, or nothing to array),
                // cnt stays -1 and each segment derives its own count from spacing.
                for (int si = 0; si < numSegments; si++)
                {
                    double effStart = segArcStart[si];
                    double effEnd = segArcEnd[si];
                    double diff = segLength[si];

                    if (diff <= 0.0) continue;

                    int cnt = segedArr0 != null ? segedArr0[si] : -1;
                    if (segedArr0 == null || cnt > 0)
                    {
                        // SnapAndDistribute passes the global range, so scale interpolation runs
                        // across the whole request rather than restarting in each segment. cnt is
                        // passed as an override, which lets a segment hold a single member.
                        List<Transform> placed = parameters.CenterObjectsOnEnds
                            ? ComputeSegmentPlacement(parameters, effStart, effEnd, diff, useSnapAndDist, arcStart, arcEnd, cnt)
                            : ComputeSegmentPlacement_EdgePinned(parameters, effStart, effEnd, diff, useSnapAndDist, arcStart, arcEnd, cnt);

                        if (result.Count > 0 && placed.Count > 0)
                        {
                            // Applying a transform to the origin gives where the source's world
                            // origin lands. When the first member of a new segment lies within 0.1
                            // model units of the previous member, the previous one is dropped. The
                            // threshold is absolute and does not scale with the geometry.
                            Point3d prevLoc = result[result.Count - 1] * Point3d.Origin;
                            Point3d currLoc = placed[0] * Point3d.Origin;
                            if (prevLoc.DistanceTo(currLoc) < 0.1)
                            {
                                result.RemoveAt(result.Count - 1);
                            }
                        }

                        result.AddRange(placed);
                    }
                }

                // Only relaxed results are reversed here, and only when StartLocation exceeds
                // EndLocation; strict results keep the order their placement routine produced.
                if (parameters.RelaxSpacing && parameters.StartLocation > parameters.EndLocation)
                    result.Reverse();

                // Runs after any reversal, so the member it drops is whichever one ends the list
                // at that point.
                ResolveClosedCurveSeam(result, parameters);

                return result;
            }

            // Single-span path: StartLocation and EndLocation are curve parameters, turned into
            // arclengths and then ordered.
            double startLen = m_curve.GetLength(new Interval(m_curve.Domain.Min, parameters.StartLocation));
            double endLen = m_curve.GetLength(new Interval(m_curve.Domain.Min, parameters.EndLocation));

            double arcStartSm = Math.Min(startLen, endLen);
            double arcEndSm = Math.Max(startLen, endLen);

            double segmentLen = arcEndSm - arcStartSm;
            // Equal start and end locations, or any pair that measures the same, give no span and
            // an empty result.
            if (segmentLen <= 0.0) return result;

            // A fresh list here is what lets AddPlacedMember record parameters. The kink path
            // leaves it null, so LastMemberParameters is null after a kink run.
            m_member_params = new List<double>();

            List<Transform> placedSm = parameters.CenterObjectsOnEnds
                ? ComputeSegmentPlacement(parameters, arcStartSm, arcEndSm, segmentLen, false, 0.0, 1.0)
                : ComputeSegmentPlacement_EdgePinned(parameters, arcStartSm, arcEndSm, segmentLen, false, 0.0, 1.0);

            // Transforms and recorded parameters are reversed together, so index i still refers to
            // the same member in both.
            if (parameters.RelaxSpacing && parameters.StartLocation > parameters.EndLocation)
            {
                placedSm.Reverse();
                m_member_params.Reverse();
            }

            // ResolveClosedCurveSeam also trims the last recorded parameter when the two lists are
            // in step.
            ResolveClosedCurveSeam(placedSm, parameters);

            return placedSm;
        }

        /// <summary>
        /// Splits total members over segment lengths by largest remainder. Each positive-length
        /// segment first gets the floor of its share. The anchor segment then takes one leftover,
        /// whatever its fraction. The rest go to the largest fractions, with ties going to segments
        /// that come sooner after the anchor in wrap-around order. Zero-length segments get
        /// nothing.
        /// </summary>
        private static int[] DistributeByLength(
            int total,
            double[] lengths,
            double totalLen,
            int preferredStartIndex = 0)
        {
            int count = lengths.Length;

            var kounts = new int[count];
            if (total <= 0 || totalLen <= 0) return kounts;

            var fracs = new double[count];
            int kountSum = 0;

            for (int i = 0; i < count; i++)
            {
                if (lengths[i] <= 0.0) continue;
                // Example: total 5 over three equal segments gives shares of 1.667, floors of 1
                // and two leftovers. With the anchor at index 0 it takes one, and the tie between
                // 1 and 2 goes to 1, giving [2, 2, 1].
                double pv = total * (lengths[i] / totalLen);
                kounts[i] = (int)Math.Floor(pv);
                fracs[i] = pv - kounts[i];
                kountSum += kounts[i];
            }

            int rem = total - kountSum;
            if (rem <= 0) return kounts;

            // The double modulo keeps a negative or oversized preferred index inside [0, count).
            int startIdx = ((preferredStartIndex) % count + count) % count;

            bool allocatedAnchor = false;
            // A zero-length anchor gets no bonus member, and zero-length segments are also
            // excluded from the remainder pass.
            if (lengths[startIdx] > 0.0)
            {
                kounts[startIdx]++;
                rem--;
                allocatedAnchor = true;
            }

            if (rem <= 0) return kounts;

            var tie_rank = new int[count];
            // tie_rank counts steps forward from the anchor with wrap-around, so equal fractions
            // are broken in favour of the segments that follow the anchor.
            for (int step = 0; step < count; step++)
                tie_rank[(startIdx + step) % count] = step;

            var order = new System.Collections.Generic.List<int>();

            for (int i2 = 0; i2 < count; i2++)
            {
                if (lengths[i2] <= 0.0)
                    continue;
                if (allocatedAnchor && i2 == startIdx)
                    continue;
                order.Add(i2);
            }

            order.Sort(delegate (int x, int y)
            {
                int cmp = fracs[y].CompareTo(fracs[x]);
                if (cmp != 0)
                    return cmp;
                return tie_rank[x].CompareTo(tie_rank[y]);
            });

            // This pass gives each eligible segment at most one extra member, in sorted order,
            // until the leftovers run out.
            for (int t = 0; t < rem && t < order.Count; t++)
            {
                kounts[order[t]]++;
            }

            return kounts;
        }

        // On a closed curve, a request that walks the entire domain (either direction) places a
        // copy at both ends of the seam; drop the last one.
        private static void ResolveClosedCurveSeam(
            System.Collections.Generic.List<Transform> list,
            ArrayCurveAdvancedParameters parameters)
        {
            // Nothing is trimmed with fewer than two members, on an open curve, or when end
            // members are not centred on the segment ends.
            if (list == null || list.Count < 2) return;
            if (m_curve == null || !m_curve.IsClosed) return;
            if (!parameters.CenterObjectsOnEnds) return;

            Interval d = m_curve.Domain;
            const double eps = RhinoMath.ZeroTolerance;
            bool walksWholeDomain =
                (Math.Abs(parameters.StartLocation - d.Min) <= eps
                    && Math.Abs(parameters.EndLocation - d.Max) <= eps)
                || (Math.Abs(parameters.StartLocation - d.Max) <= eps
                    && Math.Abs(parameters.EndLocation - d.Min) <= eps);
            // Start and end must match the domain ends within ZeroTolerance, in either order; a
            // partial range on a closed curve keeps both end members.
            if (!walksWholeDomain) return;

            list.RemoveAt(list.Count - 1);
            // The parameter list is trimmed only when it is exactly one longer than the trimmed
            // transforms, so the kink path's null list and any list not in step are left alone.
            if (m_member_params != null && m_member_params.Count == list.Count + 1)
                m_member_params.RemoveAt(m_member_params.Count - 1);
        }

        /// <summary>
        /// Returns the target size of a member at fraction s of the array, per axis, as signed
        /// lengths that BuildScaleTransform later divides by the box extents. Each axis
        /// interpolates its Start, Mid and End values; uniform mode drives all three axes from one
        /// of them to keep proportions.
        /// </summary>
        private static (double sx, double sy, double sz) EvaluateScaleTriple(double s, ArrayCurveAdvancedParameters p)
        {
            double Lerp1D(double a, double b, double t) => a + (b - a) * t;

            // Piecewise linear through Start, Mid and End, with the Mid at MidPosition clamped
            // inside (0, 1). Example: Start 1, Mid 3, End 2, MidPosition 0.25 and t 0.5 give u2 =
            // 0.25 / 0.75 = 1/3 and a value of 3 - 1/3 = 2.667.
            double LerpStartMidEnd(double start, double mid, double end, bool useMid, double t)
            {
                if (!useMid) return Lerp1D(start, end, t);

                double mid_t = Math.Max(RhinoMath.ZeroTolerance, Math.Min(1 - RhinoMath.ZeroTolerance, p.MidPosition));

                if (t <= mid_t)
                {
                    double u = (mid_t <= RhinoMath.ZeroTolerance) ? 0.0 : (t / mid_t);
                    return Lerp1D(start, mid, u);
                }

                double range = 1.0 - mid_t;
                double u2 = (range <= RhinoMath.ZeroTolerance) ? 1.0 : ((t - mid_t) / range);
                return Lerp1D(mid, end, u2);
            }

            // This is the only place Cancelled is polled, so cancellation is checked once per
            // scale evaluation. The exception propagates to Compute or ComputeBetween.
            if (Cancelled()) throw new OperationCanceledException();

            // Fractions outside [0, 1] are clamped, so values beyond the ends repeat the Start or
            // End size.
            if (s < 0.0) s = 0.0;
            else if (s > 1.0) s = 1.0;

            const double eps = 2.3283064365386963E-09;
            // The constant is below 0.001, so del is 0.001. That is the smallest magnitude any
            // returned size may have, and it is applied with the sign kept so a flip survives.
            double del = Math.Max(0.001, eps);

            BoundingBox bb = m_cached_bounding_box;
            double widthX = Math.Abs(bb.Max.X - bb.Min.X);
            double widthY = Math.Abs(bb.Max.Y - bb.Min.Y);
            double widthZ = Math.Abs(bb.Max.Z - bb.Min.Z);

            // Uniform mode: the first axis with positive width supplies the target size for that
            // axis, and the factor k = target / width scales all three widths alike. Example: a
            // box 2 by 4 by 1 with X interpolating to 6 gives k = 3 and sizes (6, 12, 3).
            if (p.ScaleMode == ArrayCurveScaleMode.Uniform)
            {
                double rawUniform;
                double ref_extent;

                // Without a valid box there are no proportions to keep, so the chosen value is
                // returned on all three axes.
                if (!bb.IsValid)
                {
                    if (widthX > 0.0) rawUniform = LerpStartMidEnd(p.X.Start, p.X.Mid, p.X.End, p.X.MidEnabled, s);
                    else if (widthY > 0.0) rawUniform = LerpStartMidEnd(p.Y.Start, p.Y.Mid, p.Y.End, p.Y.MidEnabled, s);
                    else if (widthZ > 0.0) rawUniform = LerpStartMidEnd(p.Z.Start, p.Z.Mid, p.Z.End, p.Z.MidEnabled, s);
                    else rawUniform = del;

                    if (Math.Abs(rawUniform) < del) rawUniform = rawUniform < 0.0 ? -del : del;
                    return (rawUniform, rawUniform, rawUniform);
                }

                if (widthX > 0.0)
                {
                    rawUniform = LerpStartMidEnd(p.X.Start, p.X.Mid, p.X.End, p.X.MidEnabled, s);
                    ref_extent = widthX;
                }
                else if (widthY > 0.0)
                {
                    rawUniform = LerpStartMidEnd(p.Y.Start, p.Y.Mid, p.Y.End, p.Y.MidEnabled, s);
                    ref_extent = widthY;
                }
                else if (widthZ > 0.0)
                {
                    rawUniform = LerpStartMidEnd(p.Z.Start, p.Z.Mid, p.Z.End, p.Z.MidEnabled, s);
                    ref_extent = widthZ;
                }
                else
                {
                    rawUniform = del;
                    // An all-zero box falls back to del as the size and, through the check below,
                    // to a reference extent of 1.
                    ref_extent = Math.Max(widthX, Math.Max(widthY, widthZ));
                }

                if (Math.Abs(rawUniform) < del) rawUniform = rawUniform < 0.0 ? -del : del;
                // A reference extent below del is replaced by the largest width, and by 1 if that
                // is also too small, to keep k finite.
                if (ref_extent < del)
                {
                    ref_extent = Math.Max(widthX, Math.Max(widthY, widthZ));
                    if (ref_extent < del) ref_extent = 1.0;
                }

                // The sign is carried into k, so a negative target flips all three axes together.
                double uniform_sign = (rawUniform >= 0.0) ? 1.0 : -1.0;
                double k = uniform_sign * Math.Abs(rawUniform) / ref_extent;
                double out_sx = widthX * k;
                double out_sy = widthY * k;
                double out_sz = widthZ * k;

                if (Math.Abs(out_sx) < del) out_sx = out_sx < 0.0 ? -del : del;
                if (Math.Abs(out_sy) < del) out_sy = out_sy < 0.0 ? -del : del;
                if (Math.Abs(out_sz) < del) out_sz = out_sz < 0.0 ? -del : del;

                return (out_sx, out_sy, out_sz);
            }

            // Non-uniform mode: each axis keeps its own interpolated value as an independent
            // target size. Example: a box 2 wide on X with an X value of 4 later becomes a scale
            // factor of 2 in BuildScaleTransform.
            double ssx = LerpStartMidEnd(p.X.Start, p.X.Mid, p.X.End, p.X.MidEnabled, s);
            double ssy = LerpStartMidEnd(p.Y.Start, p.Y.Mid, p.Y.End, p.Y.MidEnabled, s);
            double ssz = LerpStartMidEnd(p.Z.Start, p.Z.Mid, p.Z.End, p.Z.MidEnabled, s);

            if (Math.Abs(ssx) < del) ssx = ssx < 0.0 ? -del : del;
            if (Math.Abs(ssy) < del) ssy = ssy < 0.0 ? -del : del;
            if (Math.Abs(ssz) < del) ssz = ssz < 0.0 ? -del : del;

            return (ssx, ssy, ssz);
        }

        // Returns the unit vector the object travels along the curve. In the in-place alignment
        // modes this is the curve tangent at the point closest to the anchor; otherwise, or when
        // the curve cannot be sampled or the tangent is degenerate, it is world X.
        internal static Vector3d CurveTravelDirection(Curve curve, Point3d anchor, ArrayCurveAdvancedParameters parameters)
        {
            // Only the in-place alignment modes need the closest-point search; every other mode
            // uses world X.
            if (parameters != null
                && (parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace
                    || parameters.HorizontalAlignment == ArrayCurveHorizontalAlignmentMode.InPlace))
            {
                // Uses the tangent at the curve point nearest the anchor; a failed closest-point
                // search or a zero tangent falls through to world X.
                if (curve != null && curve.ClosestPoint(anchor, out double t))
                {
                    Vector3d tangent = curve.TangentAt(t);
                    if (tangent.Unitize())
                        return tangent;
                }
            }

            return Vector3d.XAxis;
        }

        /// <summary>
        /// Measures how long the unscaled box is along dir once rotated by the rotation-spacing
        /// angles: each rotated local axis contributes its extent times how closely it lines up
        /// with dir. Example: extents (2, 4, 1), a 90 degree rotation and dir along world X give 4,
        /// because local Y now lies along X.
        /// </summary>
        private static double ObjectWidthAlong(double sx, double sy, double sz, Vector3d dir, ArrayCurveAdvancedParameters parameters)
        {
            double rot = parameters.UseRotationSpacing ? parameters.RotationDegrees : 0.0;
            double pitch = parameters.UseRotationSpacing ? parameters.PitchDegrees : 0.0;
            double roll = parameters.UseRotationSpacing ? parameters.RollDegrees : 0.0;

            // Rotation about world Z comes first. Pitch then turns about the already rotated Y
            // axis, and roll about the twice-rotated X axis, so each angle acts in the object's
            // own frame.
            Transform spin = Transform.Identity;
            if (Math.Abs(rot) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(rot), Vector3d.ZAxis, Point3d.Origin) * spin;
            Vector3d yAxisNow = spin * Vector3d.YAxis;
            if (Math.Abs(pitch) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(pitch), yAxisNow, Point3d.Origin) * spin;
            Vector3d xAxisNow = spin * Vector3d.XAxis;
            if (Math.Abs(roll) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(roll), xAxisNow, Point3d.Origin) * spin;

            Vector3d localX = Vector3d.XAxis; localX.Transform(spin);
            Vector3d localY = Vector3d.YAxis; localY.Transform(spin);
            Vector3d localZ = Vector3d.ZAxis; localZ.Transform(spin);

            Vector3d unitDir = dir;
            // A zero direction cannot be unitized and falls back to world X.
            if (!unitDir.Unitize()) unitDir = Vector3d.XAxis;

            return Math.Abs(Vector3d.Multiply(localX, unitDir)) * Math.Abs(sx)
                + Math.Abs(Vector3d.Multiply(localY, unitDir)) * Math.Abs(sy)
                + Math.Abs(Vector3d.Multiply(localZ, unitDir)) * Math.Abs(sz);
        }

        /// <summary>
        /// Builds the world transform for one member at curve parameter t. It starts from the curve
        /// frame with local X along the tangent and reorients it according to OrientationMode. It
        /// can then pin the origin to the source's original position, and it adds the U, V and N
        /// offsets and the user rotations. Finally it maps world XY onto the result. A failed frame
        /// gives the identity.
        /// </summary>
        private static Transform CalculatePlacementTransform(Curve curve, double t, ArrayCurveAdvancedParameters parameters, Vector3d scaledSize = default)
        {
            if (!curve.PerpendicularFrameAt(t, out Plane curvePlane))
                return Transform.Identity;

            Point3d orgn = curvePlane.Origin;
            Vector3d nrml = curvePlane.ZAxis;
            Vector3d exn = curvePlane.XAxis;

            // The plane is built from an origin, an X direction and a Y direction. The tangent
            // becomes the member's X axis and the frame's X becomes its Y, so geometry built along
            // world X runs along the curve.
            Plane finalPlane = new Plane(orgn, nrml, exn);

            Vector3d targetZForOrientation = finalPlane.ZAxis;

            switch (parameters.OrientationMode)
            {
                // Stairlike keeps members level. stairX is horizontal and perpendicular to the
                // plane's X, stairZ is the horizontal heading, and the resulting plane's Z is
                // world up. Example: a tangent along world X gives stairX along Y and stairZ along
                // X. A vertical tangent has no horizontal perpendicular, so the plane's Y is used
                // instead.
                case ArrayCurveOrientationMode.Stairlike:
                    Vector3d worldUp = Vector3d.ZAxis;
                    Vector3d stairX = Vector3d.CrossProduct(worldUp, finalPlane.XAxis);
                    if (!stairX.Unitize()) stairX = finalPlane.YAxis;
                    Vector3d stairZ = Vector3d.CrossProduct(stairX, worldUp);
                    stairZ.Unitize();
                    finalPlane = new Plane(orgn, stairZ, stairX);
                    if (parameters.FlipOrientation) finalPlane.Rotate(Math.PI, finalPlane.XAxis, finalPlane.Origin);
                    break;

                // These modes keep the curve frame; FlipOrientation turns it 180 degrees about its
                // X axis, the tangent.
                case ArrayCurveOrientationMode.Curvature:
                case ArrayCurveOrientationMode.BetweenExisting:
                    if (parameters.FlipOrientation) finalPlane.Rotate(Math.PI, finalPlane.XAxis, finalPlane.Origin);
                    break;

                case ArrayCurveOrientationMode.ZAxis:
                    // Only the target is set here. The common step below turns the plane toward
                    // it, and the check after that enforces the final direction.
                    targetZForOrientation = parameters.FlipOrientation ? -Vector3d.ZAxis : Vector3d.ZAxis;
                    break;

                case ArrayCurveOrientationMode.ObjectNormal:
                    if (m_orientation_object != null)
                    {
                        // At either end of the domain, the sample point moves inward by one
                        // percent of the domain length in parameter; elsewhere the frame origin
                        // itself is sampled.
                        Point3d samplePt = orgn;
                        double sampleEps = curve.Domain.Length * 0.01;
                        if (Math.Abs(t - curve.Domain.Min) < RhinoMath.ZeroTolerance)
                            samplePt = curve.PointAt(t + sampleEps);
                        else if (Math.Abs(t - curve.Domain.Max) < RhinoMath.ZeroTolerance)
                            samplePt = curve.PointAt(t - sampleEps);

                        targetZForOrientation = SampleGeometryNormal(samplePt, parameters.FlipOrientation);
                        // If the plane faces away from the sampled normal it is flipped first, and
                        // the common step below turns it the rest of the way.
                        if (Vector3d.Multiply(finalPlane.ZAxis, targetZForOrientation) < 0.0)
                            finalPlane.Rotate(Math.PI, finalPlane.XAxis, finalPlane.Origin);

                    }
                    break;

                case ArrayCurveOrientationMode.Origin:
                    // Points the member's Z at the world origin; a member sitting at the origin
                    // has no direction and uses world Z.
                    targetZForOrientation = Point3d.Origin - finalPlane.Origin;
                    if (!targetZForOrientation.IsValid || !targetZForOrientation.Unitize())
                        targetZForOrientation = Vector3d.ZAxis;

                    if (parameters.FlipOrientation) targetZForOrientation = -targetZForOrientation;
                    break;

                default:
                    break;
            }

            // BetweenExisting and Stairlike keep their frames as built. For Curvature and the
            // default case the target is the plane's own Z, so the step below changes nothing.
            if (
                parameters.OrientationMode != ArrayCurveOrientationMode.Stairlike &&
                parameters.OrientationMode != ArrayCurveOrientationMode.BetweenExisting)
            {
                // IsParallelTo returns 1 only for vectors pointing the same way. Otherwise the
                // plane turns about the cross product by the angle between the axes, which is the
                // smallest rotation. Opposite vectors have no usable cross product and get a 180
                // degree flip about X instead.
                if (finalPlane.ZAxis.IsParallelTo(targetZForOrientation, RhinoMath.ZeroTolerance) != 1)
                {
                    Vector3d rotationAxis = Vector3d.CrossProduct(finalPlane.ZAxis, targetZForOrientation);
                    if (rotationAxis.IsValid && rotationAxis.Length > RhinoMath.ZeroTolerance)
                    {
                        double rotAngle = Vector3d.VectorAngle(finalPlane.ZAxis, targetZForOrientation);
                        finalPlane.Rotate(rotAngle, rotationAxis, finalPlane.Origin);
                    }
                    else
                    {
                        if (Vector3d.Multiply(finalPlane.ZAxis, targetZForOrientation) < 0.0)
                            finalPlane.Rotate(Math.PI, finalPlane.XAxis, finalPlane.Origin);
                    }
                }
            }

            if (parameters.OrientationMode == ArrayCurveOrientationMode.ZAxis)
            {
                // Checks the ZAxis target again, so that whatever the rotation above did, the
                // final Z never points against the requested direction.
                Vector3d explicitTargetZ = parameters.FlipOrientation ? -Vector3d.ZAxis : Vector3d.ZAxis;
                // Hard-force: if the orientation plane still points away from the requested
                // Z direction, apply a last-resort 180-degree flip.
                if (Vector3d.Multiply(finalPlane.ZAxis, explicitTargetZ) < 0.0)
                    finalPlane.Rotate(Math.PI, finalPlane.XAxis, finalPlane.Origin);
            }

            // In-place modes keep the source at its original height, its original horizontal
            // position, or both, instead of snapping it onto the curve.
            bool ignoreVertical = parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace;
            bool ignoreHorizontal = parameters.HorizontalAlignment == ArrayCurveHorizontalAlignmentMode.InPlace;

            if ((ignoreVertical || ignoreHorizontal) && m_cached_bounding_box.IsValid)
            {
                Point3d bboxCenter = m_cached_bounding_box.Center;
                double closestParam;
                // The curve frame nearest the box center is the mounting point, and each member
                // keeps the source's position relative to it. Example: box center (5,5,3),
                // mounting frame at (5,5,0) and this frame at (15,5,0) give an offset of (10,0,0).
                // Vertical in-place sets Z to 3; adding horizontal in-place moves the origin to
                // (15,5,3).
                if (curve.ClosestPoint(bboxCenter, out closestParam)
                    && curve.PerpendicularFrameAt(closestParam, out Plane mountingFrame))
                {
                    // Offset of this placement's curve frame from the frame nearest the anchor.
                    Vector3d localOffset = curvePlane.Origin - mountingFrame.Origin;

                    Point3d lifted = finalPlane.Origin;
                    if (ignoreVertical) lifted.Z = bboxCenter.Z + localOffset.Z;
                    if (ignoreHorizontal)
                    {
                        lifted.X = bboxCenter.X + localOffset.X;
                        lifted.Y = bboxCenter.Y + localOffset.Y;
                    }

                    finalPlane.Origin = lifted;
                }
            }

            double uUser = parameters.UOffset;
            double vUser = parameters.VOffset;
            double nUser = parameters.NOffset;

            // Percentage offsets are fractions of the member's scaled size: UOffset 50 with a
            // scaled X size of 4 moves 2 units. When the caller passes no size, percentage offsets
            // come out as zero.
            if (parameters.OffsetsAsPercentage)
            {
                uUser *= scaledSize.X / 100.0;
                vUser *= scaledSize.Y / 100.0;
                nUser *= scaledSize.Z / 100.0;
            }

            // Offsets run along the oriented plane's axes, so in the curve-based modes U follows
            // the tangent.
            finalPlane.Origin += finalPlane.XAxis * uUser;
            finalPlane.Origin += finalPlane.YAxis * vUser;
            finalPlane.Origin += finalPlane.ZAxis * nUser;

            // In-place members drop the curve orientation and keep world axes, at the position
            // just computed.
            if (ignoreVertical || ignoreHorizontal)
                finalPlane = new Plane(finalPlane.Origin, Vector3d.XAxis, Vector3d.YAxis);

            // User rotations apply in the order Z, then the new Y, then the new X, each about the
            // plane origin.
            if (Math.Abs(parameters.RotationDegrees) > RhinoMath.ZeroTolerance)
                finalPlane.Rotate(RhinoMath.ToRadians(parameters.RotationDegrees), finalPlane.ZAxis);
            if (Math.Abs(parameters.PitchDegrees) > RhinoMath.ZeroTolerance)
                finalPlane.Rotate(RhinoMath.ToRadians(parameters.PitchDegrees), finalPlane.YAxis);
            if (Math.Abs(parameters.RollDegrees) > RhinoMath.ZeroTolerance)
                finalPlane.Rotate(RhinoMath.ToRadians(parameters.RollDegrees), finalPlane.XAxis);

            // Maps geometry from world XY coordinates into the final plane, which is why the
            // alignment step must first bring the geometry's anchor to the world origin.
            return Transform.PlaneToPlane(Plane.WorldXY, finalPlane);
        }

        /// <summary>
        /// Converts the orientation input into the form SampleGeometryNormal queries. SubD becomes
        /// a mesh; a Brep is meshed with fast render settings and the pieces are joined. If meshing
        /// returns null, the Brep itself is kept, which SampleGeometryNormal also handles. Any
        /// other type is stored as given.
        /// </summary>
        private static void GetOrientationObject(GeometryBase orientationBase)
        {
            if (orientationBase == null)
            {
                m_orientation_object = null;
                return;
            }

            if (orientationBase is SubD)
            {
                m_orientation_object = Mesh.CreateFromSubD((SubD)orientationBase);
            }
            else if (orientationBase is Brep)
            {
                Mesh[] data = Mesh.CreateFromBrep((Brep)orientationBase, MeshingParameters.FastRenderMesh);
                if (data != null)
                {
                    Mesh combined = new Mesh();
                    foreach (Mesh m in data)
                        combined.Append(m);
                    m_orientation_object = combined;
                }
                else
                {
                    m_orientation_object = orientationBase;
                }
            }
            else
            {
                m_orientation_object = orientationBase;
            }
        }

        // Sample the unit normal of the user orientation object at a given world point.
        private static Vector3d SampleGeometryNormal(Point3d pt, bool flip)
        {
            // Returns a unit normal of the orientation object near pt. Surfaces, Breps and meshes
            // give their closest-point normal. A curve gives the direction from its nearest point
            // to pt, falling back to its plane normal, then its frame Y, then world Z. A point
            // gives the radial direction from it, and any other type gives world Z.
            Vector3d nrml;
            if (m_orientation_object is Surface surf)
            {
                surf.ClosestPoint(pt, out double u, out double v);
                nrml = surf.NormalAt(u, v);
            }
            else if (m_orientation_object is Brep brep)
            {
                // A maximum distance of double.MaxValue puts no distance limit on the
                // closest-point search, however far pt lies from the Brep.
                brep.ClosestPoint(pt, out Point3d closest, out ComponentIndex ci, out double s, out double tt, double.MaxValue, out nrml);
            }
            else if (m_orientation_object is Mesh mesh)
            {
                mesh.ClosestPoint(pt, out Point3d closest, out Vector3d mn, double.MaxValue);
                nrml = mn;
            }
            else if (m_orientation_object is Curve ocrv)
            {
                if (ocrv.ClosestPoint(pt, out double t))
                {
                    Point3d cp = ocrv.PointAt(t);
                    nrml = pt - cp;
                    if (!nrml.Unitize())
                    {
                        if (ocrv.TryGetPlane(out Plane plane))
                            nrml = plane.Normal;
                        else
                        {
                            if (ocrv.PerpendicularFrameAt(t, out Plane frame))
                            {
                                nrml = frame.YAxis;
                                if (!nrml.Unitize()) nrml = Vector3d.ZAxis;
                            }
                            else nrml = Vector3d.ZAxis;
                        }
                    }
                }
                else
                {
                    // If no closest point is found, the curve's plane normal is used, or world Z
                    // for a non-planar curve.
                    nrml = ocrv.TryGetPlane(out Plane plane) ? plane.Normal : Vector3d.ZAxis;
                }
            }
            else if (m_orientation_object is Point opt)
            {
                nrml = pt - opt.Location;
                if (!nrml.Unitize()) nrml = Vector3d.ZAxis;
            }
            else
            {
                nrml = Vector3d.ZAxis;
            }

            // Flip handling.
            if (flip) nrml = -nrml;

            // Flipping happens before unitizing, and the result is unitized again, so mesh and
            // surface normals also leave at unit length.
            nrml.Unitize();
            return nrml;
        }

        /// <summary>
        /// Returns duplicates of the source geometry. These are the block definition's objects when
        /// a definition is given and deform_block is set, otherwise the geometry array's entries;
        /// when neither applies the list is empty. Duplicate yields separate objects, so editing
        /// the list leaves the sources unchanged.
        /// </summary>
        public static System.Collections.Generic.List<Rhino.Geometry.GeometryBase> GetSourceGeometry(
            Rhino.Geometry.GeometryBase[] geometries,
            Rhino.DocObjects.InstanceDefinition instance_def,
            bool deform_block)
        {
            var result = new System.Collections.Generic.List<Rhino.Geometry.GeometryBase>();
            if (instance_def != null && deform_block)
            {
                result.AddRange(instance_def.GetObjects().Select(obj => obj.Geometry.Duplicate()));
            }
            else if (geometries != null)
            {
                result.AddRange(geometries.Select(g => g.Duplicate()));
            }
            return result;
        }

        public static void CacheBoundingBox(Rhino.Geometry.GeometryBase[] geometries, Rhino.DocObjects.InstanceDefinition instanceDef)
        {
            // The box describes the raw source, before scale or placement, and every later step
            // reads it; this method decides whether the last box can be reused.
            bool isBlock = instanceDef != null;
            bool needsUpdate = false;

            if (isBlock)
            {
                // Switching from arrays to a block, or to a different block id, invalidates the
                // cache and forgets the array reference.
                if (!m_last_cache_was_block || m_last_block_id != instanceDef.Id)
                {
                    m_last_cache_was_block = true;
                    m_last_block_id = instanceDef.Id;
                    m_last_geometries = null;
                    needsUpdate = true;
                }
            }
            else
            {
                // Arrays are compared by reference, so a new array with the same contents triggers
                // a rebuild, while the same array edited in place does not.
                if (m_last_cache_was_block || m_last_geometries != geometries)
                {
                    m_last_cache_was_block = false;
                    m_last_geometries = geometries;
                    m_last_block_id = System.Guid.Empty;
                    needsUpdate = true;
                }
            }

            // For an unchanged source, the cached box and everything derived from it stay as they
            // were.
            if (!needsUpdate) return;

            BoundingBox bb = BoundingBox.Unset;

            if (isBlock)
            {
                // A block's box is the union of each definition object's tight world box; objects
                // without geometry are skipped, and null array entries are skipped the same way
                // below.
                foreach (var rhObj in instanceDef.GetObjects())
                {
                    var geo = rhObj.Geometry;
                    if (geo != null)
                        bb.Union(geo.GetBoundingBox(true));
                }
            }
            else if (geometries != null && geometries.Length > 0)
            {
                for (int i = 0; i < geometries.Length; i++)
                {
                    var geo = geometries[i];
                    if (geo != null) bb.Union(geo.GetBoundingBox(true));
                }
            }

            // An invalid union goes through MakeValid before being cached; later steps still check
            // IsValid and take their no-box fallbacks when that check fails.
            if (!bb.IsValid) bb.MakeValid();

            double widthY = Math.Abs(bb.Max.Y - bb.Min.Y);
            m_cached_native_max = (widthY <= RhinoMath.ZeroTolerance) ? 1.0 : widthY;
            m_cached_bounding_box = bb;
        }

        // Places members along [arcStart, arcEnd] with the end members centred on the segment ends.
        // Relax mode stretches the gaps so the members fill the segment; otherwise the spacing is
        // kept and the count follows from it, or the spacing is shrunk so a requested count fits.
        private static List<Transform> ComputeSegmentPlacement(
            ArrayCurveAdvancedParameters parameters,
            double arcStart,
            double arcEnd,
            double segmentLen,
            bool useGlobalInterpolation = false,
            double globalArcStart = 0.0,
            double globalArcEnd = 1.0,
            int objectCountOverride = -1)
        {
            // The context is shared by ref with the ScaleAt, MemberWidth, IsDegenerateWidth and
            // GapBetween overloads; reversed_request is set just after construction.
            var ctx = new CenteredPlacementContext
            {
                parameters = parameters,
                useGlobalInterpolation = useGlobalInterpolation,
                arcEnd = arcEnd,
                segmentLen = segmentLen,
                arcStart = arcStart,
                globalArcEnd = globalArcEnd,
                globalArcStart = globalArcStart
            };

            var result = new List<Transform>();
            Transform alignment = Transform.Identity;
            // Alignment is added only when bounding-box-center orientation is on; otherwise
            // members are placed from the geometry's own origin.
            if (parameters.OrientFromBoundingBoxCenter && m_cached_bounding_box.IsValid)
                alignment = ComputeAlignment(parameters);

            ctx.reversed_request = parameters.StartLocation > parameters.EndLocation;
            // A per-segment override from the kink path wins over ObjectCount; a non-positive
            // result means the count comes from spacing.
            int requestedCount = objectCountOverride >= 0 ? objectCountOverride : parameters.ObjectCount;
            bool countDriven = requestedCount > 0;
            // endTolerance is 0.01 length units; the strict count loop lets the last member run
            // past the segment by up to this much.
            double endTolerance = Math.Max(0.01, 1e-09);
            // Spacing as it was before any write-back; ApplySpacingCandidate compares against it
            // to skip writes that would change nothing.
            double originalSpacing = parameters.Spacing;

            if (parameters.RelaxSpacing)
            {
                int count;
                if (countDriven)
                {
                    // A kink-path override may be 1, since a segment may be given a single member;
                    // a plain request needs at least 2, so that both ends are occupied.
                    int minCount = objectCountOverride >= 0 ? 1 : 2;
                    count = Math.Min(Math.Max(requestedCount, minCount), MaxMembers);
                }
                else
                {
                    // Grow the count until the members overrun the segment, then step back one.
                    for (count = 2; count < MaxMembers; count++)
                    {
                        var trialSx = new double[count];
                        var trialSy = new double[count];
                        var trialSz = new double[count];
                        var trialWidths = new double[count];
                        for (int i = 0; i < count; i++)
                        {
                            ScaleAt(i, count, out trialSx[i], out trialSy[i], out trialSz[i], ref ctx);
                            trialWidths[i] = MemberWidth(trialSx[i], trialSy[i], trialSz[i], ref ctx);
                        }

                        // The total is the centre-to-centre distance from the first member to the
                        // last, because end members sit centred on the segment ends. The loop
                        // stops at the first count whose total exceeds slightly less than
                        // segmentLen. The count then steps back one, to at least 2.
                        double total = 0.0;
                        for (int i = 0; i < count - 1; i++)
                        {
                            double gap = GapBetween(trialWidths[i], trialWidths[i + 1], ref ctx);
                            bool degenerate = IsDegenerateWidth(trialWidths[i], trialSx[i], trialSy[i], trialSz[i], ref ctx)
                                || IsDegenerateWidth(trialWidths[i + 1], trialSx[i + 1], trialSy[i + 1], trialSz[i + 1], ref ctx);
                            if (degenerate && gap < 0.0) gap = 0.0;
                            total += trialWidths[i] * 0.5 + gap + trialWidths[i + 1] * 0.5;
                        }

                        if (total > segmentLen * 0.9999999850988388) break;
                    }
                    count = Math.Max(2, count - 1);
                }

                var sx = new double[count];
                var sy = new double[count];
                var sz = new double[count];
                var widths = new double[count];
                for (int i = 0; i < count; i++)
                {
                    ScaleAt(i, count, out sx[i], out sy[i], out sz[i], ref ctx);
                    widths[i] = MemberWidth(sx[i], sy[i], sz[i], ref ctx);
                }

                var gaps = new double[count - 1];
                var pairDegenerate = new bool[count - 1];
                double gapSum = 0.0;
                for (int i = 0; i < count - 1; i++)
                {
                    pairDegenerate[i] = IsDegenerateWidth(widths[i], sx[i], sy[i], sz[i], ref ctx)
                        || IsDegenerateWidth(widths[i + 1], sx[i + 1], sy[i + 1], sz[i + 1], ref ctx);
                    double gap = GapBetween(widths[i], widths[i + 1], ref ctx);
                    if (pairDegenerate[i] && gap < 0.0) gap = 0.0;
                    gaps[i] = gap;
                    gapSum += gap;
                }

                double widthSum = 0.0;
                for (int i = 0; i < count; i++) widthSum += widths[i];
                double endHalves = 0.5 * (widths[0] + widths[count - 1]);
                // Slack is the length left after the inner widths and natural gaps. It is shared
                // equally among the gaps, so the last centre lands on arcEnd. Example: a segment
                // of 10 with three members of width 2 and spacing 0 gives occupied 4, slack 6 and
                // extraGap 3, so centres sit at 0, 5 and 10 from arcStart. A forced count that
                // does not fit gives negative slack and overlapping members.
                double slack = segmentLen - (widthSum - endHalves) - gapSum;
                double extraGap = count > 1 ? slack / (count - 1) : 0.0;

                // Only count-driven placements write their resulting spacing back; automatic
                // counts leave Spacing alone.
                if (countDriven && count > 1)
                    ReportRelaxedSpacing(parameters, widths, gaps, extraGap, pairDegenerate, originalSpacing);

                var arcs = new double[count];
                arcs[0] = arcStart;
                // Positions always run upward from arcStart here; ComputeCore reverses the list
                // afterwards for a reversed relaxed request.
                for (int i = 1; i < count; i++)
                    arcs[i] = arcs[i - 1] + widths[i - 1] * 0.5 + (gaps[i - 1] + extraGap) + widths[i] * 0.5;

                for (int i = 0; i < count; i++)
                {
                    // A position with no curve parameter is skipped, except a first member at
                    // arclength 0 or a last one at the full curve length, which map to the domain
                    // ends.
                    if (!m_curve.LengthParameter(arcs[i], out double curveT))
                    {
                        if (i == 0 && Math.Abs(arcs[i]) < RhinoMath.SqrtEpsilon)
                            curveT = m_curve.Domain.Min;
                        else if (i == count - 1 && Math.Abs(arcs[i] - m_curve.GetLength()) < RhinoMath.SqrtEpsilon)
                            curveT = m_curve.Domain.Max;
                        else
                            continue;
                    }
                    AddPlacedMember(result, curveT, sx[i], sy[i], sz[i], parameters, alignment);
                }
            }
            else
            {
                bool reversed = ctx.reversed_request;
                // Strict members start from the end the request begins at: arcEnd when reversed,
                // arcStart otherwise, inset by endTolerance when end members are not centred.
                double firstArc = parameters.CenterObjectsOnEnds
                    ? (reversed ? arcEnd : arcStart)
                    : (reversed ? arcEnd - endTolerance : arcStart + endTolerance);

                int count;
                if (countDriven)
                {
                    count = Math.Min(Math.Max(requestedCount, 1), MaxMembers);
                }
                else
                {
                    // Grow the count while every step stays positive and inside the segment.
                    for (count = 2; ; count++)
                    {
                        if (count > MaxMembers) { count = MaxMembers; break; }

                        var trialSx = new double[count];
                        var trialSy = new double[count];
                        var trialSz = new double[count];
                        var trialWidths = new double[count];
                        for (int i = 0; i < count; i++)
                        {
                            ScaleAt(i, count, out trialSx[i], out trialSy[i], out trialSz[i], ref ctx);
                            trialWidths[i] = MemberWidth(trialSx[i], trialSy[i], trialSz[i], ref ctx);
                        }

                        // A count fits while each centre-to-centre step is positive and the run
                        // from the first centre stays within segmentLen plus endTolerance. The
                        // first failure steps the count back one, keeping at least 2; without a
                        // failure, growth stops at MaxMembers.
                        bool fits = true;
                        double run = 0.0;
                        for (int i = 1; i < count; i++)
                        {
                            bool degenerate = IsDegenerateWidth(trialWidths[i - 1], trialSx[i - 1], trialSy[i - 1], trialSz[i - 1], ref ctx)
                                || IsDegenerateWidth(trialWidths[i], trialSx[i], trialSy[i], trialSz[i], ref ctx);
                            double step = trialWidths[i - 1] * 0.5 + StrictGap(parameters, trialWidths[i - 1], trialWidths[i], degenerate) + trialWidths[i] * 0.5;
                            if (step <= RhinoMath.ZeroTolerance) { fits = false; break; }
                            run += step;
                            if (run > segmentLen + endTolerance) { fits = false; break; }
                        }

                        if (!fits) { count = Math.Max(2, count - 1); break; }
                    }
                }

                var sx = new double[count];
                var sy = new double[count];
                var sz = new double[count];
                var widths = new double[count];
                for (int i = 0; i < count; i++)
                {
                    ScaleAt(i, count, out sx[i], out sy[i], out sz[i], ref ctx);
                    widths[i] = MemberWidth(sx[i], sy[i], sz[i], ref ctx);
                }

                var pairDegenerate = new bool[count - 1];
                for (int i = 0; i < count - 1; i++)
                    pairDegenerate[i] = IsDegenerateWidth(widths[i], sx[i], sy[i], sz[i], ref ctx)
                        || IsDegenerateWidth(widths[i + 1], sx[i + 1], sy[i + 1], sz[i + 1], ref ctx);

                // FitStrictSpacing must run before the positions below, since it may lower
                // parameters.Spacing and StrictGap reads the new value. Here occupied counts only
                // the inner widths, matching centred end members.
                if (countDriven && count > 1)
                {
                    // The available length runs from the first centre to the far end of the
                    // segment, in the direction of travel.
                    double available = reversed ? firstArc - arcStart : arcEnd - firstArc;
                    if (available < 0.0) available = 0.0;
                    double widthSum = 0.0;
                    for (int i = 0; i < count; i++) widthSum += widths[i];
                    double occupied = widthSum - 0.5 * (widths[0] + widths[count - 1]);
                    FitStrictSpacing(parameters, widths, pairDegenerate, occupied, available, originalSpacing);
                }

                var arcs = new double[count];
                arcs[0] = firstArc;
                for (int i = 1; i < count; i++)
                {
                    // Each step spans half of each neighbour plus the strict gap; reversed
                    // requests subtract, walking back from arcEnd.
                    double step = widths[i - 1] * 0.5 + StrictGap(parameters, widths[i - 1], widths[i], pairDegenerate[i - 1]) + widths[i] * 0.5;
                    arcs[i] = reversed ? arcs[i - 1] - step : arcs[i - 1] + step;
                }

                // PlaceMembers drops positions that LengthParameter cannot map, except the first.
                PlaceMembers(result, arcs, sx, sy, sz, reversed, parameters, alignment);
            }

            return result;
        }

        // Places members along [arcStart, arcEnd] with the end members' outer edges pinned to the
        // segment ends.
        private static List<Transform> ComputeSegmentPlacement_EdgePinned(
            ArrayCurveAdvancedParameters parameters,
            double arcStart,
            double arcEnd,
            double segmentLen,
            bool useGlobalInterpolation = false,
            double globalArcStart = 0.0,
            double globalArcEnd = 1.0,
            int objectCountOverride = -1)
        {
            // Holds the same fields as the centred routine's context, in its own struct type, so
            // this routine binds to the EdgePinnedPlacementContext overloads of the helpers.
            var ctx = new EdgePinnedPlacementContext
            {
                parameters = parameters,
                useGlobalInterpolation = useGlobalInterpolation,
                arcEnd = arcEnd,
                segmentLen = segmentLen,
                arcStart = arcStart,
                globalArcEnd = globalArcEnd,
                globalArcStart = globalArcStart
            };

            var result = new List<Transform>();
            Transform alignment = Transform.Identity;
            if (parameters.OrientFromBoundingBoxCenter && m_cached_bounding_box.IsValid)
                alignment = ComputeAlignment(parameters);

            ctx.reversed_request = parameters.StartLocation > parameters.EndLocation;
            int requestedCount = objectCountOverride >= 0 ? objectCountOverride : parameters.ObjectCount;
            bool countDriven = requestedCount > 0;
            double endTolerance = Math.Max(0.01, 1e-09);
            double originalSpacing = parameters.Spacing;
            bool reversed = ctx.reversed_request;

            if (parameters.RelaxSpacing)
            {
                int count;
                if (countDriven)
                {
                    // Edge pinning accepts a single requested member, so the minimum here is 1.
                    count = Math.Min(Math.Max(requestedCount, 1), MaxMembers);
                }
                else
                {
                    // Grow the count until widths plus gaps overrun the segment, then step back one.
                    for (count = 1; count < MaxMembers; count++)
                    {
                        var trialSx = new double[count];
                        var trialSy = new double[count];
                        var trialSz = new double[count];
                        var trialWidths = new double[count];
                        for (int i = 0; i < count; i++)
                        {
                            ScaleAt(i, count, out trialSx[i], out trialSy[i], out trialSz[i], ref ctx);
                            trialWidths[i] = MemberWidth(trialSx[i], trialSy[i], trialSz[i], ref ctx);
                        }

                        // Unlike the centred loop, the total includes every full width, since
                        // outer edges rather than centres meet the segment ends. The count starts
                        // at 1 and falls back to at least 1, so one member is placed even when it
                        // is wider than the segment.
                        double total = 0.0;
                        for (int i = 0; i < count; i++)
                            total += trialWidths[i];
                        for (int i = 0; i < count - 1; i++)
                        {
                            double gap = GapBetween(trialWidths[i], trialWidths[i + 1], ref ctx);
                            bool degenerate = IsDegenerateWidth(trialWidths[i], trialSx[i], trialSy[i], trialSz[i], ref ctx)
                                || IsDegenerateWidth(trialWidths[i + 1], trialSx[i + 1], trialSy[i + 1], trialSz[i + 1], ref ctx);
                            if (degenerate && gap < 0.0) gap = 0.0;
                            total += gap;
                        }

                        if (total > segmentLen * 0.9999999850988388) break;
                    }
                    count = Math.Max(1, count - 1);
                }

                var sx = new double[count];
                var sy = new double[count];
                var sz = new double[count];
                var widths = new double[count];
                for (int i = 0; i < count; i++)
                {
                    ScaleAt(i, count, out sx[i], out sy[i], out sz[i], ref ctx);
                    widths[i] = MemberWidth(sx[i], sy[i], sz[i], ref ctx);
                }

                var gaps = new double[Math.Max(0, count - 1)];
                var pairDegenerate = new bool[Math.Max(0, count - 1)];
                double gapSum = 0.0;
                for (int i = 0; i < count - 1; i++)
                {
                    pairDegenerate[i] = IsDegenerateWidth(widths[i], sx[i], sy[i], sz[i], ref ctx)
                        || IsDegenerateWidth(widths[i + 1], sx[i + 1], sy[i + 1], sz[i + 1], ref ctx);
                    double gap = GapBetween(widths[i], widths[i + 1], ref ctx);
                    if (pairDegenerate[i] && gap < 0.0) gap = 0.0;
                    gaps[i] = gap;
                    gapSum += gap;
                }

                double widthSum = 0.0;
                for (int i = 0; i < count; i++) widthSum += widths[i];
                // Example: a segment of 10 with three members of width 2 and spacing 0 gives slack
                // 4 and extraGap 2, so centres sit at 1, 5 and 9 and the outer edges touch both
                // ends. A single member gets no extra gap and sits against the starting edge.
                double slack = segmentLen - (widthSum + gapSum);
                double extraGap = count > 1 ? slack / (count - 1) : 0.0;

                if (countDriven && count > 1)
                    ReportRelaxedSpacing(parameters, widths, gaps, extraGap, pairDegenerate, originalSpacing);

                var arcs = new double[count];
                if (!reversed)
                {
                    arcs[0] = arcStart + 0.5 * widths[0];
                    for (int i = 1; i < count; i++)
                        arcs[i] = arcs[i - 1] + 0.5 * widths[i - 1] + (gaps[i - 1] + extraGap) + 0.5 * widths[i];
                }
                else
                {
                    // A reversed request mirrors the walk from arcEnd, so the first member's outer
                    // edge touches the far end.
                    arcs[0] = arcEnd - 0.5 * widths[0];
                    for (int i = 1; i < count; i++)
                        arcs[i] = arcs[i - 1] - (0.5 * widths[i - 1] + (gaps[i - 1] + extraGap) + 0.5 * widths[i]);
                }

                PlaceMembers(result, arcs, sx, sy, sz, reversed, parameters, alignment);
            }
            else
            {
                int count;
                if (countDriven)
                {
                    count = Math.Min(Math.Max(requestedCount, 1), MaxMembers);
                }
                else
                {
                    // A single member that doesn't fit leaves the segment empty.
                    var firstScale = EvaluateScaleTriple(0.0, parameters);
                    // The single-member check uses only the scale at fraction 0; when even that
                    // member is wider than the segment, no members are placed.
                    if (MemberWidth(firstScale.sx, firstScale.sy, firstScale.sz, ref ctx) > segmentLen * 0.9999999850988388)
                        return result;

                    // Grow the count while the last member's outer edge stays inside the segment.
                    for (count = 2; ; count++)
                    {
                        if (count > MaxMembers) { count = MaxMembers; break; }

                        var trialSx = new double[count];
                        var trialSy = new double[count];
                        var trialSz = new double[count];
                        var trialWidths = new double[count];
                        for (int i = 0; i < count; i++)
                        {
                            ScaleAt(i, count, out trialSx[i], out trialSy[i], out trialSz[i], ref ctx);
                            trialWidths[i] = MemberWidth(trialSx[i], trialSy[i], trialSz[i], ref ctx);
                        }

                        // run tracks the centre of member i, measured from arcStart. Growth stops
                        // as soon as that member's outer edge would pass segmentLen plus
                        // endTolerance, and the count steps back to at least 2.
                        double run = 0.5 * trialWidths[0];
                        bool fits = true;
                        for (int i = 1; i < count; i++)
                        {
                            bool degenerate = IsDegenerateWidth(trialWidths[i - 1], trialSx[i - 1], trialSy[i - 1], trialSz[i - 1], ref ctx)
                                || IsDegenerateWidth(trialWidths[i], trialSx[i], trialSy[i], trialSz[i], ref ctx);
                            run += StrictGap(parameters, trialWidths[i - 1], trialWidths[i], degenerate) + 0.5 * trialWidths[i - 1] + 0.5 * trialWidths[i];
                            if (run + 0.5 * trialWidths[i] > segmentLen + endTolerance) { fits = false; break; }
                        }

                        if (!fits) { count = Math.Max(2, count - 1); break; }
                    }
                }

                var sx = new double[count];
                var sy = new double[count];
                var sz = new double[count];
                var widths = new double[count];
                for (int i = 0; i < count; i++)
                {
                    ScaleAt(i, count, out sx[i], out sy[i], out sz[i], ref ctx);
                    widths[i] = MemberWidth(sx[i], sy[i], sz[i], ref ctx);
                }

                var pairDegenerate = new bool[count - 1];
                for (int i = 0; i < count - 1; i++)
                    pairDegenerate[i] = IsDegenerateWidth(widths[i], sx[i], sy[i], sz[i], ref ctx)
                        || IsDegenerateWidth(widths[i + 1], sx[i + 1], sy[i + 1], sz[i + 1], ref ctx);

                double firstArc = reversed ? arcEnd - 0.5 * widths[0] : arcStart + 0.5 * widths[0];

                if (countDriven)
                {
                    if (count > 1)
                    {
                        double widthSum = 0.0;
                        for (int i = 0; i < count; i++) widthSum += widths[i];
                        // Here occupied is the full width sum, because both outer edges must stay
                        // within the segment.
                        FitStrictSpacing(parameters, widths, pairDegenerate, widthSum, segmentLen, originalSpacing);
                    }

                    // If the first member alone leaves the segment by more than endTolerance,
                    // nothing is placed.
                    if (firstArc - 0.5 * widths[0] < arcStart - endTolerance || firstArc + 0.5 * widths[0] > arcEnd + endTolerance)
                        return result;

                    // Members whose outer edge would leave the segment are dropped.
                    var boundedArcs = new List<double>(count) { firstArc };
                    // Walks outward and stops at the first member whose outer edge would leave the
                    // segment, so fewer members than requested come back when the spacing cannot
                    // shrink enough.
                    for (int i = 1; i < count; i++)
                    {
                        double step = 0.5 * widths[i - 1] + StrictGap(parameters, widths[i - 1], widths[i], pairDegenerate[i - 1]) + 0.5 * widths[i];
                        double next = reversed ? boundedArcs[i - 1] - step : boundedArcs[i - 1] + step;
                        bool overruns = reversed
                            ? next - 0.5 * widths[i] < arcStart - endTolerance
                            : next + 0.5 * widths[i] > arcEnd + endTolerance;
                        if (overruns) break;
                        boundedArcs.Add(next);
                    }

                    PlaceMembers(result, boundedArcs, sx, sy, sz, reversed, parameters, alignment);
                    return result;
                }

                // Automatic counts were chosen to fit, so these positions are laid without bounds
                // checks.
                var arcs = new double[count];
                arcs[0] = firstArc;
                for (int i = 1; i < count; i++)
                {
                    double step = 0.5 * widths[i - 1] + StrictGap(parameters, widths[i - 1], widths[i], pairDegenerate[i - 1]) + 0.5 * widths[i];
                    arcs[i] = reversed ? arcs[i - 1] - step : arcs[i - 1] + step;
                }

                PlaceMembers(result, arcs, sx, sy, sz, reversed, parameters, alignment);
            }

            return result;
        }

        // Places a member at each arclength position; a position that misses the curve is skipped,
        // except the first, which falls back onto the curve end it starts from.
        private static void PlaceMembers(
            List<Transform> result,
            IReadOnlyList<double> arcs,
            double[] sx, double[] sy, double[] sz,
            bool reversed,
            ArrayCurveAdvancedParameters parameters,
            Transform alignment)
        {
            // arcs may be shorter than the scale arrays, as with the bounded walk above; index i
            // pairs each position with its own scale.
            for (int i = 0; i < arcs.Count; i++)
            {
                if (!m_curve.LengthParameter(arcs[i], out double curveT))
                {
                    if (i != 0) continue;
                    // A first position that misses the curve is pinned to the domain end the
                    // placement starts from: the maximum when reversed, the minimum otherwise.
                    curveT = reversed ? m_curve.Domain.Max : m_curve.Domain.Min;
                }
                AddPlacedMember(result, curveT, sx[i], sy[i], sz[i], parameters, alignment);
            }
        }

        private static void AddPlacedMember(
            List<Transform> result,
            double curveT,
            double sx, double sy, double sz,
            ArrayCurveAdvancedParameters parameters,
            Transform alignment)
        {
            // Parameters are recorded only while m_member_params is non-null, which happens only
            // on the single-span path of ComputeCore; the order matches the transforms added to
            // result.
            m_member_params?.Add(curveT);
            Transform placement = CalculatePlacementTransform(m_curve, curveT, parameters, new Vector3d(sx, sy, sz));
            // Uses the same composition as the seam placement: alignment first, then the
            // world-origin scale, then the curve frame.
            result.Add(placement * BuildScaleTransform(sx, sy, sz) * alignment);
        }

        // Gap after a member in strict spacing mode, never overlapping more than 99% of the width.
        private static double StrictGap(ArrayCurveAdvancedParameters parameters, double previousWidth, double nextWidth, bool degenerate)
        {
            // Percentage spacing is a fraction of the previous member's width, and absolute
            // spacing is a length; either way the gap is floored at 99% overlap. Example: absolute
            // spacing -5 with widths 3 and 4 gives max(-5, -2.97) = -2.97. Degenerate pairs never
            // overlap.
            double gap = parameters.SpacingMode == ArrayCurveSpacingMode.Percentage
                ? Math.Max(parameters.Spacing * previousWidth, -previousWidth * 0.99)
                : Math.Max(parameters.Spacing, -Math.Min(previousWidth, nextWidth) * 0.99);
            if (degenerate && gap < 0.0) gap = 0.0;
            return gap;
        }

        // Writes a recomputed spacing back to the parameters, never below the overlap floor.
        private static void ApplySpacingCandidate(ArrayCurveAdvancedParameters parameters, double candidate, double floor, double originalSpacing)
        {
            // A non-finite candidate keeps the current Spacing. A candidate within SqrtEpsilon of
            // the original spacing is not written, so rounding noise leaves the caller's value
            // untouched.
            if (!RhinoMath.IsValidDouble(candidate)) candidate = parameters.Spacing;
            if (candidate < floor) candidate = floor;
            if (RhinoMath.IsValidDouble(candidate) && Math.Abs(candidate - originalSpacing) > RhinoMath.SqrtEpsilon)
                parameters.Spacing = candidate;
        }

        // When a requested count would overrun the available length at the current spacing,
        // shrinks the spacing so the members fit.
        private static void FitStrictSpacing(
            ArrayCurveAdvancedParameters parameters,
            double[] widths,
            bool[] pairDegenerate,
            double occupied,
            double available,
            double originalSpacing)
        {
            // The floors are the tightest overlap limits over all pairs, taken as the largest
            // per-pair floor, so the written spacing pushes no pair past 99% overlap.
            bool percentage = parameters.SpacingMode == ArrayCurveSpacingMode.Percentage;
            double absFloor = double.NegativeInfinity;
            double ratioFloor = double.NegativeInfinity;
            double widthTotal = 0.0;
            double gapTotal = 0.0;

            for (int i = 1; i < widths.Length; i++)
            {
                bool degenerate = pairDegenerate[i - 1];
                if (percentage)
                {
                    double floor = -widths[i - 1] * 0.99;
                    if (degenerate && floor < 0.0) floor = 0.0;
                    double ratio = floor / Math.Max(widths[i - 1], RhinoMath.ZeroTolerance);
                    if (ratio > ratioFloor) ratioFloor = ratio;
                    // In percentage mode each gap is Spacing times the previous width, so the
                    // total gap is Spacing times the sum of those widths; that is why the
                    // candidate below divides by widthTotal.
                    widthTotal += widths[i - 1];
                }
                else
                {
                    double floor = -Math.Min(widths[i - 1], widths[i]) * 0.99;
                    if (degenerate && floor < 0.0) floor = 0.0;
                    if (floor > absFloor) absFloor = floor;
                }
                gapTotal += StrictGap(parameters, widths[i - 1], widths[i], degenerate);
            }

            // Nothing changes when the members, with their current gaps, already fit within the
            // available length.
            if (!(occupied + gapTotal > available * 0.9999999850988388)) return;

            // Example (absolute): four centred members of width 2 give occupied 6. With spacing 2
            // the gaps total 6, and 12 exceeds the available 9, so room is 3 and Spacing becomes
            // 1. Room can be negative, in which case the floor takes over.
            double room = available - occupied;
            if (percentage)
                ApplySpacingCandidate(parameters, widthTotal > RhinoMath.ZeroTolerance ? room / widthTotal : 0.0, ratioFloor, originalSpacing);
            else
                ApplySpacingCandidate(parameters, room / (widths.Length - 1), absFloor, originalSpacing);
        }

        // Writes the effective spacing a relaxed, count-driven placement ended up with back to the
        // parameters.
        private static void ReportRelaxedSpacing(
            ArrayCurveAdvancedParameters parameters,
            double[] widths,
            double[] gaps,
            double extraGap,
            bool[] pairDegenerate,
            double originalSpacing)
        {
            // Reports the gaps the relaxed layout actually used, natural gap plus the shared
            // extra, as a new Spacing value. Example: absolute mode with natural gaps of 0 and
            // extraGap 3 reports a Spacing of 3.
            bool percentage = parameters.SpacingMode == ArrayCurveSpacingMode.Percentage;
            double gapTotal = 0.0;
            double widthTotal = 0.0;
            double absFloor = double.NegativeInfinity;
            double ratioFloor = double.NegativeInfinity;
            int pairs = widths.Length - 1;

            for (int i = 0; i < pairs; i++)
            {
                double gap = gaps[i] + extraGap;
                bool degenerate = pairDegenerate[i];
                if (degenerate && gap < 0.0) gap = 0.0;

                if (percentage)
                {
                    // Percentage gaps from GapBetween are relative to the mean of the two
                    // neighbours, so the ratio is the total gap over the sum of mean widths.
                    double meanWidth = Math.Max(0.5 * (widths[i] + widths[i + 1]), RhinoMath.ZeroTolerance);
                    double floor = -0.5 * (widths[i] + widths[i + 1]) * 0.99;
                    if (degenerate && floor < 0.0) floor = 0.0;
                    double ratio = floor / meanWidth;
                    if (ratio > ratioFloor) ratioFloor = ratio;
                    widthTotal += meanWidth;
                }
                else
                {
                    double floor = -Math.Min(widths[i], widths[i + 1]) * 0.99;
                    if (degenerate && floor < 0.0) floor = 0.0;
                    if (floor > absFloor) absFloor = floor;
                }
                gapTotal += gap;
            }

            if (percentage)
                ApplySpacingCandidate(parameters, widthTotal > RhinoMath.ZeroTolerance ? gapTotal / widthTotal : parameters.Spacing, ratioFloor, originalSpacing);
            else
                ApplySpacingCandidate(parameters, gapTotal / pairs, absFloor, originalSpacing);
        }

        // Curve parameters of the members placed by the last computation.
        private static System.Collections.Generic.List<double> m_member_params;

        /// <summary>
        /// Gives the width of a member along its direction of travel, from its target sizes.
        /// Without a valid box it is the X size, floored at 0.0001. In strict mode with a chosen
        /// axis it is that axis's size, floored at 1% of the largest size. Otherwise it is the
        /// rotated footprint along the travel direction, replaced by 0.1 when at most 0.001 or not
        /// finite.
        /// </summary>
        private static double MemberWidth(double sx, double sy, double sz, ref CenteredPlacementContext ctx)
        {
            if (!m_cached_bounding_box.IsValid)
            {
                double w = Math.Abs(sx);
                double floor = Math.Max(0.0001, 0.01 * w);
                if (w < floor) w = floor;
                return w;
            }

            if (!ctx.parameters.RelaxSpacing && ctx.parameters.StrictSpacingAxis != ArrayCurveStrictSpacingAxis.Auto)
            {
                double chosen;
                switch (ctx.parameters.StrictSpacingAxis)
                {
                    case ArrayCurveStrictSpacingAxis.X: chosen = Math.Abs(sx); break;
                    case ArrayCurveStrictSpacingAxis.Y: chosen = Math.Abs(sy); break;
                    case ArrayCurveStrictSpacingAxis.Z: chosen = Math.Abs(sz); break;
                    default: chosen = Math.Abs(sx); break;
                }

                double maxScaled = Math.Max(Math.Max(Math.Abs(sx), Math.Abs(sy)), Math.Abs(sz));
                double floorStrict = Math.Max(1e-08, 0.01 * maxScaled);
                if (chosen < floorStrict) chosen = floorStrict;
                return chosen;
            }

            // Rotations count toward the footprint only when UseRotationSpacing is on, mirroring
            // ObjectWidthAlong. Example: sizes (2, 4, 1) with a 90 degree rotation about Z and
            // travel along world X give a width of 4.
            double rot = ctx.parameters.UseRotationSpacing ? ctx.parameters.RotationDegrees : 0.0;
            double pitch = ctx.parameters.UseRotationSpacing ? ctx.parameters.PitchDegrees : 0.0;
            double roll = ctx.parameters.UseRotationSpacing ? ctx.parameters.RollDegrees : 0.0;

            Transform spin = Transform.Identity;
            if (Math.Abs(rot) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(rot), Vector3d.ZAxis, Point3d.Origin) * spin;
            Vector3d yAxisNow = spin * Vector3d.YAxis;
            if (Math.Abs(pitch) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(pitch), yAxisNow, Point3d.Origin) * spin;
            Vector3d xAxisNow = spin * Vector3d.XAxis;
            if (Math.Abs(roll) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(roll), xAxisNow, Point3d.Origin) * spin;

            Vector3d localX = Vector3d.XAxis; localX.Transform(spin);
            Vector3d localY = Vector3d.YAxis; localY.Transform(spin);
            Vector3d localZ = Vector3d.ZAxis; localZ.Transform(spin);

            // World axis the object travels along the curve: In-Place alignment pivots on the
            // curve, so the spread is measured along the travel direction rather than world X.
            Vector3d worldPerp = (ctx.parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace
                || ctx.parameters.HorizontalAlignment == ArrayCurveHorizontalAlignmentMode.InPlace)
                ? m_travel_dir
                : Vector3d.XAxis;

            double xProjAbs = Math.Abs(Vector3d.Multiply(localX, worldPerp));
            double yProjAbs = Math.Abs(Vector3d.Multiply(localY, worldPerp));
            double zProjAbs = Math.Abs(Vector3d.Multiply(localZ, worldPerp));

            double computedWidthMagnitude = xProjAbs * Math.Abs(sx) + yProjAbs * Math.Abs(sy) + zProjAbs * Math.Abs(sz);

            // The floor is absolute, so any member narrower than 0.001 units along the travel axis
            // is treated as 0.1 wide.
            if (!RhinoMath.IsValidDouble(computedWidthMagnitude) || computedWidthMagnitude <= 0.001)
                computedWidthMagnitude = 0.1;

            return computedWidthMagnitude;
        }

        // Tolerance-gate: is the object's rotated footprint along the travel axis zero/negligible
        // (within 1% of its maximum footprint extent along that axis)? For such members
        // negative (overlapping) gaps are clamped to zero.
        private static bool IsDegenerateWidth(double rotatedWidth, double sx, double sy, double sz, ref CenteredPlacementContext ctx)
        {
            // Example: sizes (2, 4, 1) outside the in-place modes give a maximum of 2 and a
            // tolerance of 0.02, so only widths up to 0.02 count as degenerate. Outside in-place
            // modes the maximum is |sx|, whatever the rotation.
            double maxWidthY = MaxTravelWidth(sx, sy, sz, ref ctx);
            double toleranceY = Math.Max(maxWidthY * 0.01, 1e-08);
            return rotatedWidth <= toleranceY;
        }

        // Maximum footprint extent along the travel axis. Used only for the
        // degenerate-width tolerance gate.
        private static double MaxTravelWidth(double sx, double sy, double sz, ref CenteredPlacementContext ctx)
        {
            bool inPlace = (ctx.parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace
                || ctx.parameters.HorizontalAlignment == ArrayCurveHorizontalAlignmentMode.InPlace);

            if (inPlace)
            {
                // In-place modes weight each size by how far the travel direction points along
                // that world axis.
                return Math.Abs(m_travel_dir.X) * Math.Abs(sx)
                    + Math.Abs(m_travel_dir.Y) * Math.Abs(sy)
                    + Math.Abs(m_travel_dir.Z) * Math.Abs(sz);
            }

            return Math.Abs(sx);
        }

        /// <summary>
        /// Gives the gap between neighbours for relaxed spacing. Percentage spacing is a fraction
        /// of the neighbours' mean width, and absolute spacing is a length. Either is floored at
        /// 99% overlap, measured on the mean width or on the narrower member respectively. Example:
        /// percentage 0.5 between widths 2 and 4 gives 1.5.
        /// </summary>
        private static double GapBetween(double widthA, double widthB, ref CenteredPlacementContext ctx)
        {
            if (ctx.parameters.SpacingMode == ArrayCurveSpacingMode.Percentage)
            {
                double raw = ctx.parameters.Spacing * (0.5 * (widthA + widthB));
                double floor = -0.5 * (widthA + widthB) * 0.99;
                return Math.Max(raw, floor);
            }
            else
            {
                double floor = -Math.Min(widthA, widthB) * 0.99;
                return Math.Max(ctx.parameters.Spacing, floor);
            }
        }

        /// <summary>
        /// Maps member idx to a scale fraction, evenly spaced by index and flipped for reversed
        /// requests. Example: with five members, idx 1 gets 0.25, or 0.75 when reversed; a single
        /// member gets 0.
        /// </summary>
        private static void ScaleAt(int idx, int count, out double sx, out double sy, out double sz, ref CenteredPlacementContext ctx)
        {
            double t;
            if (count <= 1)
                t = 0.0;
            else
            {
                t = (double)idx / (double)(count - 1);
                if (ctx.reversed_request)
                    t = 1.0 - t;
            }

            // With global interpolation, the fraction is turned into an arclength inside this
            // segment and re-expressed over the whole request range, clamped to [0, 1]. Example: a
            // segment from 20 to 30 inside a global range from 0 to 40, with fraction 0.5, gives
            // arclength 25 and a global fraction of 0.625.
            if (ctx.useGlobalInterpolation)
            {
                double curArc = ctx.reversed_request ? (ctx.arcEnd - t * ctx.segmentLen) : (ctx.arcStart + t * ctx.segmentLen);
                double globalLen = Math.Max(ctx.globalArcEnd - ctx.globalArcStart, RhinoMath.ZeroTolerance);
                double v = (curArc - ctx.globalArcStart) / globalLen;
                if (v < 0.0) v = 0.0;
                else if (v > 1.0) v = 1.0;
                if (ctx.reversed_request) v = 1.0 - v;
                t = v;
            }

            var tr = EvaluateScaleTriple(t, ctx.parameters);
            sx = tr.sx; sy = tr.sy; sz = tr.sz;
        }

        /// <summary>
        /// Per-call settings that the centred placement passes by ref into its helper overloads.
        /// The twin type below has the same fields; the two types only select which set of
        /// overloads a call binds to.
        /// </summary>
        private struct CenteredPlacementContext
        {
            public ArrayCurveAdvancedParameters parameters;

            /// <summary>
            /// Set after construction from StartLocation &gt; EndLocation; ScaleAt reads it to flip
            /// fractions and arclengths.
            /// </summary>
            public bool reversed_request;
            public bool useGlobalInterpolation;
            public double arcEnd;
            public double segmentLen;
            public double arcStart;
            /// <summary>
            /// Arclength range of the whole request, used only when useGlobalInterpolation is on.
            /// </summary>
            public double globalArcEnd;
            public double globalArcStart;
        }

        /// <summary>
        /// Context for the edge-pinned placement, matching CenteredPlacementContext field for
        /// field.
        /// </summary>
        private struct EdgePinnedPlacementContext
        {
            public ArrayCurveAdvancedParameters parameters;

            public bool reversed_request;
            public bool useGlobalInterpolation;
            public double arcEnd;
            public double segmentLen;
            public double arcStart;
            public double globalArcEnd;
            public double globalArcStart;
        }

        /// <summary>
        /// Edge-pinned counterpart of the centred MemberWidth, with the same floors, axis choice
        /// and rotated footprint; both must change together for the two placement styles to measure
        /// members alike.
        /// </summary>
        private static double MemberWidth(double sx, double sy, double sz, ref EdgePinnedPlacementContext ctx)
        {
            if (!m_cached_bounding_box.IsValid)
            {
                double w = Math.Abs(sx);
                double floor = Math.Max(0.0001, 0.01 * w);
                if (w < floor) w = floor;
                return w;
            }

            if (!ctx.parameters.RelaxSpacing && ctx.parameters.StrictSpacingAxis != ArrayCurveStrictSpacingAxis.Auto)
            {
                double chosen;
                switch (ctx.parameters.StrictSpacingAxis)
                {
                    case ArrayCurveStrictSpacingAxis.X: chosen = Math.Abs(sx); break;
                    case ArrayCurveStrictSpacingAxis.Y: chosen = Math.Abs(sy); break;
                    case ArrayCurveStrictSpacingAxis.Z: chosen = Math.Abs(sz); break;
                    default: chosen = Math.Abs(sx); break;
                }

                // Defensive tolerance-gate floor.
                double maxScaled = Math.Max(Math.Max(Math.Abs(sx), Math.Abs(sy)), Math.Abs(sz));
                double floorStrict = Math.Max(1e-08, 0.01 * maxScaled);
                if (chosen < floorStrict) chosen = floorStrict;
                return chosen;
            }

            double rot = ctx.parameters.UseRotationSpacing ? ctx.parameters.RotationDegrees : 0.0;
            double pitch = ctx.parameters.UseRotationSpacing ? ctx.parameters.PitchDegrees : 0.0;
            double roll = ctx.parameters.UseRotationSpacing ? ctx.parameters.RollDegrees : 0.0;

            Transform spin = Transform.Identity;
            if (Math.Abs(rot) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(rot), Vector3d.ZAxis, Point3d.Origin) * spin;
            Vector3d yAxisNow = spin * Vector3d.YAxis;
            if (Math.Abs(pitch) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(pitch), yAxisNow, Point3d.Origin) * spin;
            Vector3d xAxisNow = spin * Vector3d.XAxis;
            if (Math.Abs(roll) > RhinoMath.ZeroTolerance)
                spin = Transform.Rotation(RhinoMath.ToRadians(roll), xAxisNow, Point3d.Origin) * spin;

            Vector3d localX = Vector3d.XAxis; localX.Transform(spin);
            Vector3d localY = Vector3d.YAxis; localY.Transform(spin);
            Vector3d localZ = Vector3d.ZAxis; localZ.Transform(spin);

            Vector3d worldPerp = (ctx.parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace
                || ctx.parameters.HorizontalAlignment == ArrayCurveHorizontalAlignmentMode.InPlace)
                ? m_travel_dir
                : Vector3d.XAxis;

            double xProjAbs = Math.Abs(Vector3d.Multiply(localX, worldPerp));
            double yProjAbs = Math.Abs(Vector3d.Multiply(localY, worldPerp));
            double zProjAbs = Math.Abs(Vector3d.Multiply(localZ, worldPerp));

            double computedWidthMagnitude = xProjAbs * Math.Abs(sx) + yProjAbs * Math.Abs(sy) + zProjAbs * Math.Abs(sz);
            if (!RhinoMath.IsValidDouble(computedWidthMagnitude) || computedWidthMagnitude <= 0.001)
                computedWidthMagnitude = 0.1;

            return computedWidthMagnitude;
        }

        // Tolerance-gate: is the object's rotated footprint along the travel axis zero/negligible
        // (within 1% of its maximum footprint extent along that axis)? For such members
        // negative (overlapping) gaps are clamped to zero.
        private static bool IsDegenerateWidth(double rotatedWidth, double sx, double sy, double sz, ref EdgePinnedPlacementContext ctx)
        {
            // Applies the same 1% tolerance test as the centred overload, on the edge-pinned
            // context.
            double maxWidthRelax = MaxTravelWidth(sx, sy, sz, ref ctx);
            double toleranceRelax = Math.Max(maxWidthRelax * 0.01, 1e-08);

            return rotatedWidth <= toleranceRelax;
        }

        /// <summary>
        /// Follows the same rule as the centred overload: travel-weighted sizes in the in-place
        /// modes, otherwise the X size.
        /// </summary>
        private static double MaxTravelWidth(double sx, double sy, double sz, ref EdgePinnedPlacementContext ctx)
        {
            bool inPlace = (ctx.parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace
                || ctx.parameters.HorizontalAlignment == ArrayCurveHorizontalAlignmentMode.InPlace);

            if (inPlace)
            {
                return Math.Abs(m_travel_dir.X) * Math.Abs(sx)
                                                + Math.Abs(m_travel_dir.Y) * Math.Abs(sy)
                                                + Math.Abs(m_travel_dir.Z) * Math.Abs(sz);
            }

            return Math.Abs(sx);
        }

        /// <summary>
        /// Matches the centred GapBetween; percentage gaps use the mean width of the two
        /// neighbours.
        /// </summary>
        private static double GapBetween(double widthA, double widthB, ref EdgePinnedPlacementContext ctx)
        {
            if (ctx.parameters.SpacingMode == ArrayCurveSpacingMode.Percentage)
            {

                double raw = ctx.parameters.Spacing * (0.5 * (widthA + widthB));
                double floor = -0.5 * (widthA + widthB) * 0.99;

                return Math.Max(raw, floor);
            }
            else
            {
                double floor = -Math.Min(widthA, widthB) * 0.99;
                return Math.Max(ctx.parameters.Spacing, floor);
            }
        }

        /// <summary>
        /// Edge-pinned counterpart of the centred ScaleAt, with the same reversal and global
        /// interpolation rules.
        /// </summary>
        private static void ScaleAt(int idx, int count, out double sx, out double sy, out double sz, ref EdgePinnedPlacementContext ctx)
        {
            double t;
            if (count <= 1)
                t = 0.0;
            else
            {
                t = (double)idx / (double)(count - 1);
                if (ctx.reversed_request)
                    t = 1.0 - t;
            }

            if (ctx.useGlobalInterpolation)
            {
                double curArc = ctx.reversed_request ? (ctx.arcEnd - t * ctx.segmentLen) : (ctx.arcStart + t * ctx.segmentLen);
                double globalLen = Math.Max(ctx.globalArcEnd - ctx.globalArcStart, RhinoMath.ZeroTolerance);
                double v = (curArc - ctx.globalArcStart) / globalLen;
                if (v < 0.0) v = 0.0;
                else if (v > 1.0) v = 1.0;
                if (ctx.reversed_request) v = 1.0 - v;
                t = v;
            }

            var tr = EvaluateScaleTriple(t, ctx.parameters);
            sx = tr.sx; sy = tr.sy; sz = tr.sz;
        }

        // Resolved placement frame (placement plus alignment) at curve parameter t.
        internal static bool TryGetPlacementFrame(
            Curve curve, double t,
            ArrayCurveAdvancedParameters parameters,
            out Transform tf)
        {
            // Gives the frame a member would get at t, without the scale transform, using the
            // bounding box and orientation object cached by the last computation. Alignment is
            // applied whenever that box is valid. Returns false for a null or invalid curve or
            // missing parameters.
            tf = Transform.Identity;
            if (curve == null || !curve.IsValid || parameters == null) return false;

            // Percentage offsets need a size, and since no member index is known here, the
            // start-of-array size is used.
            Vector3d scaledSize = default;
            if (parameters.OffsetsAsPercentage)
            {
                var scaled_start = EvaluateScaleTriple(0.0, parameters);
                scaledSize = new Vector3d(scaled_start.sx, scaled_start.sy, scaled_start.sz);
            }

            Transform placement = CalculatePlacementTransform(curve, t, parameters, scaledSize);
            // An invalid placement fails the call and leaves tf as the identity.
            if (!placement.IsValid) return false;

            Transform align = Transform.Identity;
            if (m_cached_bounding_box.IsValid)
                align = ComputeAlignment(parameters);

            tf = placement * align;
            return true;
        }

        /// <summary>
        /// Returns the signed per-axis target size at fraction s, from the cached box and the scale
        /// settings, or zero for missing parameters. Outside a computation the cancellation
        /// callback is null, so Cancelled returns false here.
        /// </summary>
        public static Vector3d ScaledSizeAt(double s, ArrayCurveAdvancedParameters parameters)
        {
            if (parameters == null) return Vector3d.Zero;
            var tr = EvaluateScaleTriple(s, parameters);
            return new Vector3d(tr.sx, tr.sy, tr.sz);
        }

        /// <summary>
        /// Computes the alignment/orientation transform for a geometry bounding box
        /// based on the array parameters.
        /// </summary>
        private static Transform ComputeAlignment(ArrayCurveAdvancedParameters parameters)
        {
            // Builds the translation that brings the geometry's anchor to the world origin before
            // scaling and placement. With center orientation, the box center is moved there. The
            // vertical and horizontal modes then shift the rotated box so its bottom, centre or
            // top in Z, and its left, centre or right in Y, sit on that origin.
            if (!m_cached_bounding_box.IsValid)
                return Transform.Identity;

            Vector3d vec_shift = Vector3d.Zero;
            if (parameters.OrientFromBoundingBoxCenter)
                vec_shift = -(Vector3d)m_cached_bounding_box.Center;

            // Rotations here are applied roll about X first, then pitch about Y, then rotation
            // about Z, all about world axes, so the extents below are measured on the rotated box.
            Transform transform_rotation = Transform.Identity;
            if (Math.Abs(parameters.RollDegrees) > RhinoMath.ZeroTolerance)
                transform_rotation = Transform.Rotation(RhinoMath.ToRadians(parameters.RollDegrees), Vector3d.XAxis, Point3d.Origin) * transform_rotation;
            if (Math.Abs(parameters.PitchDegrees) > RhinoMath.ZeroTolerance)
                transform_rotation = Transform.Rotation(RhinoMath.ToRadians(parameters.PitchDegrees), Vector3d.YAxis, Point3d.Origin) * transform_rotation;
            if (Math.Abs(parameters.RotationDegrees) > RhinoMath.ZeroTolerance)
                transform_rotation = Transform.Rotation(RhinoMath.ToRadians(parameters.RotationDegrees), Vector3d.ZAxis, Point3d.Origin) * transform_rotation;

            Point3d minPt = m_cached_bounding_box.Min;
            Point3d maxPt = m_cached_bounding_box.Max;

            double minY = double.MaxValue;
            double maxY = double.MinValue;
            double minZ = double.MaxValue;
            double maxZ = double.MinValue;

            // Each bit of i picks min or max on one axis, so the loop visits all eight corners;
            // each corner is shifted and rotated before the Y and Z extents are taken.
            for (int i = 0; i < 8; i++)
            {
                Point3d corner = new Point3d(
                    (i & 1) == 0 ? minPt.X : maxPt.X,
                    (i & 2) == 0 ? minPt.Y : maxPt.Y,
                    (i & 4) == 0 ? minPt.Z : maxPt.Z
                );
                corner += vec_shift;
                corner.Transform(transform_rotation);

                if (corner.Y < minY) minY = corner.Y;
                if (corner.Y > maxY) maxY = corner.Y;
                if (corner.Z < minZ) minZ = corner.Z;
                if (corner.Z > maxZ) maxZ = corner.Z;
            }

            double shift_bbox_y = 0.0, shift_bbox_z = 0.0;

            if (parameters.VerticalAlignment != ArrayCurveVerticalAlignmentMode.Unset
                && parameters.VerticalAlignment != ArrayCurveVerticalAlignmentMode.InPlace)
            {
                switch (parameters.VerticalAlignment)
                {
                    // Example: a box with Z from 0 to 2, no center shift and no rotation gives 0
                    // for Bottom, -1 for Center and -2 for Top, so the chosen face ends up at the
                    // curve's local origin.
                    case ArrayCurveVerticalAlignmentMode.Bottom:
                        shift_bbox_z = -minZ;
                        break;
                    case ArrayCurveVerticalAlignmentMode.Center:
                        shift_bbox_z = -0.5 * (minZ + maxZ);
                        break;
                    case ArrayCurveVerticalAlignmentMode.Top:
                        shift_bbox_z = -maxZ;
                        break;
                }
            }

            if (parameters.HorizontalAlignment != ArrayCurveHorizontalAlignmentMode.Unset
                && parameters.HorizontalAlignment != ArrayCurveHorizontalAlignmentMode.InPlace)
            {
                switch (parameters.HorizontalAlignment)
                {
                    case ArrayCurveHorizontalAlignmentMode.Left:
                        shift_bbox_y = -minY;
                        break;
                    case ArrayCurveHorizontalAlignmentMode.Center:
                        shift_bbox_y = -0.5 * (minY + maxY);
                        break;
                    case ArrayCurveHorizontalAlignmentMode.Right:
                        shift_bbox_y = -maxY;
                        break;
                }
            }

            Vector3d correct_shift = new Vector3d(0.0, shift_bbox_y, shift_bbox_z);
            // The shift is found in rotated coordinates and mapped back with the inverse rotation,
            // so it applies to the unrotated geometry that placement receives. A non-invertible
            // rotation leaves the shift as measured.
            if (transform_rotation.TryGetInverse(out Transform transform_rotation_inv))
                correct_shift.Transform(transform_rotation_inv);

            Vector3d correct_vec_shift = vec_shift + correct_shift;
            // A negligible total shift returns the identity, which LastPlacementAnchor reads as an
            // anchor at the origin.
            if (Math.Abs(correct_vec_shift.X) <= RhinoMath.ZeroTolerance &&
                Math.Abs(correct_vec_shift.Y) <= RhinoMath.ZeroTolerance &&
                Math.Abs(correct_vec_shift.Z) <= RhinoMath.ZeroTolerance)
            {
                return Transform.Identity;
            }

            return Transform.Translation(correct_vec_shift);
        }
    }
}
