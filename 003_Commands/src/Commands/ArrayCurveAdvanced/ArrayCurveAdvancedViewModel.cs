/*
 * Holds the editable state for arraying source objects along one or more drive curves, and turns
 * UI edits into writes on a single shared ArrayCurveAdvancedParameters object. The source is
 * either the selected document objects (mode 0) or a block definition picked by name (mode 1).
 * Each setter clamps or converts its input between curve parameter, arc length and percentage,
 * writes the result into m_parameters, raises change notifications for every dependent UI value,
 * and then calls OnParametersChanged. Switching modes swaps in that mode's saved alignment, clears
 * the grips, re-derives sizes from the new source and rebuilds the grips in a fixed order. The
 * primary curve uses m_parameters directly. Each additional drive is resolved on every enumeration
 * and gets a cloned parameter set whose span is rebased by fraction onto its own domain.
 */
using Commands.UI;
using Newtonsoft.Json;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        /// <summary>
        /// Selected source mode: 0 is document geometry and 1 is a block, as IsGeometryMode and
        /// IsBlockMode read it.
        /// </summary>
        private int m_mode_selected_index;
        /// <summary>
        /// True when Spacing is stored as a fraction of the Y start size (Percentage). False when
        /// it is in world units (Fixed).
        /// </summary>
        private bool m_spacing_mode;
        private bool m_applying_edits = false;

        private Dictionary<(Guid Id, int SubObjectIndex), ObjectAttributes> m_preserved_attributes;
        /// <summary>
        /// Set to true only while the ModeSelectedIndex setter runs its steps, and cleared just
        /// before the single trailing OnParametersChanged call.
        /// </summary>
        private bool m_in_mode_transition = false;
        private bool m_computing = false;
        private bool m_escape_pressed = false;
        private bool m_prompt_shown = false;
        private string m_busy_prompt;
        private string m_prior_prompt;
        private Stopwatch m_escape_pump_timer;

        private bool m_has_seen_geometry = false;

        // Cached parameter values (protected by SetProperty).
        private Curve m_target_curve;
        private bool m_repeat_segments;
        private GeometryBase m_orientation_geometry;

        private bool m_gc_valid = false;
        private GripContextKey m_gc_key;
        private GripContextValue m_gc_value;

        /// <summary>
        /// Object types accepted as a drive path: curves, SubD objects and mesh edges.
        /// </summary>
        internal const ObjectType DrivePathFilter = ObjectType.Curve | ObjectType.SubD | ObjectType.MeshEdge;
        private ArrayCurveAdvancedParameters m_edit_entry_parameters;
        /// <summary>
        /// The conduit is bound to the same document, and the block list is filled before any
        /// BlockSelectedIndex lookup runs against it.
        /// </summary>
        public ArrayCurveAdvancedViewModel(RhinoDoc doc)
        {
            this.Document = doc;
            this.Conduit = new ArrayCurveAdvancedConduit(doc);
            RefreshBlockList();
        }
        public int ModeSelectedIndex
        {
            get
            {
                return m_mode_selected_index;
            }
            set
            {
                // Re-selecting the current mode returns here, so grips and sizes are not torn down
                // and rebuilt for nothing.
                if (m_mode_selected_index == value)
                    return;

                m_in_mode_transition = true;

                // Save current mode's alignment
                if (m_mode_selected_index == 0)
                {
                    // The alignment of the mode being left is stored first, so each mode later
                    // gets back its own alignment and not the other mode's.
                    m_doc_v_align = m_parameters.VerticalAlignment;
                    m_doc_h_align = m_parameters.HorizontalAlignment;
                }
                else if (m_mode_selected_index == 1)
                {
                    m_block_v_align = m_parameters.VerticalAlignment;
                    m_block_h_align = m_parameters.HorizontalAlignment;
                }

                // Determine new mode's alignment
                ArrayCurveVerticalAlignmentMode newVAlign;
                ArrayCurveHorizontalAlignmentMode newHAlign;
                if (value == 1) // Block
                {
                    // Coming into Block mode; effective default is CENTER.
                    newVAlign = (m_block_v_align == ArrayCurveVerticalAlignmentMode.InPlace) ? ArrayCurveVerticalAlignmentMode.Center : m_block_v_align;
                    newHAlign = (m_block_h_align == ArrayCurveHorizontalAlignmentMode.InPlace) ? ArrayCurveHorizontalAlignmentMode.Center : m_block_h_align;
                }
                else // Geometry
                {
                    newVAlign = m_doc_v_align;
                    newHAlign = m_doc_h_align;
                }

                // Apply alignment if changed (order: alignment → clear → index → notify → CreateGrips)

                if (m_parameters.VerticalAlignment != newVAlign)
                {
                    // The backing index fields are written directly and notified by hand instead
                    // of going through the index properties. This applies the alignment without
                    // triggering another parameter recompute in the middle of the transition.
                    m_parameters.VerticalAlignment = newVAlign;
                    m_vertical_alignment_selected_index = ArrayCurveAlignmentHelpers.VerticalToUiIndex(newVAlign);
                    RaisePropertyChanged(nameof(VerticalAlignmentSelectedIndex));
                }
                if (m_parameters.HorizontalAlignment != newHAlign)
                {
                    m_parameters.HorizontalAlignment = newHAlign;
                    m_horizontal_alignment_selected_index = ArrayCurveAlignmentHelpers.HorizontalToUiIndex(newHAlign);
                    RaisePropertyChanged(nameof(HorizontalAlignmentSelectedIndex));
                }

                // Grip setup: ClearGrips followed by CreateGrips on EVERY mode change.
                ClearGrips();
                // Turning object size back on means the size values below come from the newly
                // active source rather than being carried over from the previous mode.
                UseObjectSize = true;
                Conduit.PreviewObject = null;

                m_mode_selected_index = value;
                RaisePropertyChanged(nameof(ModeSelectedIndex));
                RaisePropertyChanged(nameof(IsGeometryMode));
                RaisePropertyChanged(nameof(IsBlockMode));

                // Re-fire BlockSelectedIndex on Block mode return.
                if (IsBlockMode && BlockSelectedIndex >= 0)
                {
                    // The self-assignment re-runs the BlockSelectedIndex setter for its side
                    // effects. It clears the preview, recomputes source metrics, applies the
                    // object size and calls OnParametersChanged for the chosen block.
                    BlockSelectedIndex = BlockSelectedIndex;
                }

                UpdateSourceGeometryMetrics();

                if (UseObjectSize)
                {
                    ApplyGeometrySizeToValues();
                }

                // CreateGrips runs after the mode index, alignment and sizes are final, so the
                // grips are placed on the new configuration.
                CreateGrips();

                m_in_mode_transition = false;
                // The flag is cleared before this call, so the final recompute sees a finished
                // transition.
                OnParametersChanged();
            }
        }
        public bool IsGeometryMode { get => ModeSelectedIndex == 0; }
        public bool IsBlockMode { get => ModeSelectedIndex == 1; }

        public Point3d ObjectPivot { get; set; } = Point3d.Origin;

        public List<string> BlockList
        {
            get
            {
                return m_block_list;
            }
        }

        public int BlockSelectedIndex
        {
            get
            {
                // An empty id means no block is chosen, which the UI reads as no selection (-1).
                if (m_selected_block_id == Guid.Empty)
                    return -1;

                // The index is found by the block's name. If that name is no longer in
                // m_block_list, IndexOf yields -1.
                return m_block_list.IndexOf(this.GetBlockNameById(m_selected_block_id));
            }
            set
            {
                // Out-of-range values, including -1, are ignored silently, and the current block
                // stays selected.
                if (value < 0 || value >= m_block_list.Count)
                    return;

                // The name at the list position is mapped back to a block id, so the list must be
                // kept in step with the document's block names.
                Guid guid = this.GetBlockIdByName(m_block_list[value]);

                m_selected_block_id = guid;
                RaisePropertyChanged(nameof(BlockSelectedIndex));

                if (this.Conduit != null)
                {
                    this.Conduit.PreviewObject = null;
                }

                UpdateSourceGeometryMetrics();

                // UseObjectSize=true path: source change → geometry snapshot + transform recompute.
                if (UseObjectSize)
                {
                    ApplyGeometrySizeToValues();
                }

                OnParametersChanged();
            }
        }

        public Guid SelectedBlockId { get => m_selected_block_id; }
        public RhinoObject[] SelectedRhinoObjects
        {
            get
            {
                return m_selected_rhino_objects;
            }
            set
            {
                // The array is compared by reference. Assigning the same array instance is a
                // no-op, and null is stored as an empty array.
                if (m_selected_rhino_objects != value)
                {
                    this.Conduit.PreviewObject = null;
                    m_selected_rhino_objects = value ?? Array.Empty<RhinoObject>();

                    UpdateSourceGeometryMetrics();

                    if (UseObjectSize)
                    {
                        ApplyGeometrySizeToValues();
                    }

                    RaisePropertyChanged(nameof(SelectedRhinoObjects));
                    OnParametersChanged();
                }
            }
        }

        public List<Transform> GripTransforms { get; private set; } = new List<Transform>();

        public RhinoDoc Document { get; set; }

        // Target curve + optional sub-component selection (whole curve
        // when CurveComponents is empty).
        public Guid CurveId
        {
            get => m_curve_id;
            // Changing the id raises no notification and no recompute. Callers set TargetCurve to
            // trigger the update.
            set { if (!m_curve_id.Equals(value)) m_curve_id = value; }
        }

        private Guid m_curve_id = Guid.Empty;

        public ComponentIndex[] CurveComponents
        {
            get => m_curve_components;
            // Null is normalised to an empty array, which means the whole curve is used.
            set { m_curve_components = value ?? Array.Empty<ComponentIndex>(); }
        }
        private ComponentIndex[] m_curve_components = Array.Empty<ComponentIndex>();

        /// <summary>
        /// A new reference is built on every read from the current id and components. The duplicate
        /// checks below rely on its value equality.
        /// </summary>
        public DriveReference PrimaryDriveRef => new DriveReference(m_curve_id, m_curve_components);

        public IReadOnlyList<DriveReference> AdditionalTargetDrives => m_additional_target_drives;
        private readonly List<DriveReference> m_additional_target_drives = new List<DriveReference>();

        // idempotent; empty/duplicate references silently dropped.
        public void AddAdditionalTargetDrives(IEnumerable<DriveReference> drives)
        {
            if (drives is null) return;
            bool changed = false;
            foreach (var d in drives)
            {
                // Empty references and a copy of the primary are dropped, so the primary is never
                // listed twice.
                if (d.IsEmpty || d.Equals(PrimaryDriveRef))
                    continue;
                if (!m_additional_target_drives.Contains(d))
                {
                    m_additional_target_drives.Add(d);
                    changed = true;
                }
            }
            // OnParametersChanged is called at most once per batch, and only if a reference was
            // really added.
            if (changed) OnParametersChanged();
        }

        // Remove only the picked refs.
        public void RemoveAdditionalTargetDrives(IEnumerable<DriveReference> drives)
        {
            if (drives is null) return;
            bool changed = false;
            foreach (var d in drives)
            {
                // List.Remove returns false for references that are not present, so unknown drives
                // are ignored.
                if (m_additional_target_drives.Remove(d))
                    changed = true;
            }
            if (changed) OnParametersChanged();
        }

        public void ClearAdditionalTargetCurves()
        {
            // Clearing an already empty list does not trigger a recompute.
            if (m_additional_target_drives.Count == 0) return;
            m_additional_target_drives.Clear();
            OnParametersChanged();
        }

        // Primary first, then additional; each yields (curve, ref, isPrimary) so
        // caller can pick primary parameters vs per-curve mutated copies.
        public System.Collections.Generic.IEnumerable<(Rhino.Geometry.Curve Curve, DriveReference Ref, bool IsPrimary)> EnumerateTargetCurves()
        {
            // The seen set skips an additional drive equal to the primary. This can happen because
            // CurveId can change after drives were added, and the setter does not purge them.
            var seen = new System.Collections.Generic.HashSet<DriveReference>();

            // The primary is yielded only when both the curve geometry and its id are set.
            if (TargetCurve != null && CurveId != Guid.Empty)
            {
                seen.Add(PrimaryDriveRef);
                yield return (TargetCurve, PrimaryDriveRef, true);
            }

            foreach (var d in m_additional_target_drives)
            {
                if (d.IsEmpty) continue;
                if (!seen.Add(d)) continue;
                // Because this is a lazy iterator, each enumeration resolves the additional drives
                // again from the document. References that do not resolve or give an invalid curve
                // are skipped without error.
                var crv = d.ResolveCurve(Document);
                if (crv is null || !crv.IsValid) continue;
                yield return (crv, d, false);
            }
        }

        // Per-curve parameters. Primary returns the VM's own params object.
        // Additional clones the VM params and rebases span onto the additional
        // curve's own domain.
        public ArrayCurveAdvancedParameters ParametersForCurve(Rhino.Geometry.Curve curve, bool isPrimary)
        {
            if (isPrimary)
                return m_parameters;

            // The JSON round trip produces an independent copy, so rebasing the span does not
            // alter the primary's parameters. If deserialization fails, the shared object is
            // returned and its span is not rebased.
            var clone = ArrayCurveAdvancedParametersJson.Deserialize(ArrayCurveAdvancedParametersJson.Serialize(m_parameters));
            if (clone is null) return m_parameters;

            // Example: on a primary domain of [0,10] with start 2 and end 8, the fractions are
            // (0.2, 0.8). On an additional curve with domain [5,25], that span becomes start 9 and
            // end 21.
            var (f0, f1) = PrimarySpanFractions();
            ApplySpanFractionToCurve(clone, curve, f0, f1);
            return clone;
        }

        private static bool SpanIsPerSegment(ArrayCurveAdvancedParameters p)
        {
            // Per-segment span handling applies only when snapping to kinks is on and the kink
            // mode repeats per segment.
            return p != null && p.SnapToKinks && p.ArrayCurveKinkMode == ArrayCurveKinkHandlingMode.RepeatPerSegment;
        }

        // First G1 segment of a curve — RepeatPerSegment-correct span domain.
        private static Interval FirstSegmentDomain(Curve curve)
        {
            Interval full = curve.Domain;
            // A G1 kink counts only when it lies strictly inside the domain by more than
            // ZeroTolerance. Example: for domain [0,3] with a corner at 1, the result is [0,1].
            // With no interior kink, the full domain is returned.
            if (curve.GetNextDiscontinuity(Continuity.G1_continuous,
                                           full.Min, full.Max,
                                           out double firstKink) &&
                firstKink > full.Min + RhinoMath.ZeroTolerance &&
                firstKink < full.Max - RhinoMath.ZeroTolerance)
            {
                return new Interval(full.Min, firstKink);
            }
            return full;
        }

        // Primary span as a normalized fraction of its own effective span domain: the whole curve,
        // or the first segment when per-segment repeat is active.
        private (double F0, double F1) PrimarySpanFractions()
        {
            // With no primary curve, the whole span (0 to 1) is assumed.
            if (TargetCurve == null) return (0.0, 1.0);
            var dom = SpanIsPerSegment(m_parameters)
                ? FirstSegmentDomain(TargetCurve)
                : TargetCurve.Domain;
            double span = dom.Max - dom.Min;
            // A degenerate span domain falls back to the whole span instead of dividing by zero.
            if (span <= RhinoMath.ZeroTolerance) return (0.0, 1.0);
            return ((m_parameters.StartLocation - dom.Min) / span,
                    (m_parameters.EndLocation - dom.Min) / span);
        }

        // Rebases span explicitly into the given curve's OWN domain/span-domain (using its own mode).
        private void ApplySpanFractionToCurve(ArrayCurveAdvancedParameters target,
                                              Curve curve,
                                              double f0,
                                              double f1)
        {
            if (target == null || curve == null) return;
            // The target's own kink settings pick the domain. Clones carry the primary's settings,
            // so both sides use the same rule.
            var dom = SpanIsPerSegment(target)
                ? FirstSegmentDomain(curve)
                : curve.Domain;
            double span = dom.Max - dom.Min;
            target.StartLocation = dom.Min + f0 * span;
            target.EndLocation = dom.Min + f1 * span;
        }

        // Primary uses cached GripTransforms; additional recompute on the clone.
        public List<Transform> CommitTransformsForCurve(Rhino.Geometry.Curve curve,
                                                        bool isPrimary,
                                                        ArrayCurveAdvancedParameters curveParams)
        {
            // A copy of the cached list is returned so callers cannot change GripTransforms. If
            // the cache is empty, even the primary falls through to a fresh computation.
            if (isPrimary && GripTransforms != null && GripTransforms.Count > 0)
                return new List<Transform>(GripTransforms);

            return ComputeTransformsWith(curve, curveParams, null);
        }

        public void ClearCommitAttributes() => this.m_attributes = null;

        /// <summary>
        /// Builds a straight line along world X from x=0 to the horizontal length of the active
        /// span. Its start and end Z come from the span's end points, and its domain is set to (t0,
        /// t1) so its parameters match the source curve's. The out subCurve is null when the span
        /// is too short or Trim fails.
        /// </summary>
        public LineCurve FlowCurve(out Curve subCurve)
        {
            subCurve = null;
            var curve = this.TargetCurve;
            if (curve == null || !curve.IsValid)
            {
                return null;
            }

            Interval domain = this.TargetCurve.Domain;
            double start = this.m_parameters.StartLocation;
            double end = this.m_parameters.EndLocation;

            // Start and end are clamped into the curve domain. They are only clamped, not ordered,
            // until the next step.
            if (start < domain.Min) start = domain.Min;
            if (start > domain.Max) start = domain.Max;
            if (end < domain.Min) end = domain.Min;
            if (end > domain.Max) end = domain.Max;

            // Reversed start and end are accepted. The trim always runs from the lower parameter
            // to the higher one.
            double t0 = Math.Min(start, end);
            double t1 = Math.Max(start, end);

            // Baseline straight is built from the TRIMMED sub-curve (same segment the array uses),
            // not the whole curve.
            if (t1 - t0 > RhinoMath.ZeroTolerance)
            {
                subCurve = this.TargetCurve.Trim(t0, t1);
            }

            // If the trim failed or is invalid, the whole curve is used for the length and the Z
            // values.
            Curve trimmedSource = (subCurve != null && subCurve.IsValid) ? subCurve : this.TargetCurve;

            Curve profile = trimmedSource.DuplicateCurve();
            if (profile == null || !profile.IsValid)
            {
                return null;
            }

            // Projecting onto world XY measures only the horizontal length. Example: a ramp rising
            // 3 over a run of 4 gives len 4, not 5.
            profile.Transform(Transform.PlanarProjection(Plane.WorldXY));

            double len = profile.GetLength();
            if (!RhinoMath.IsValidDouble(len) || len <= RhinoMath.ZeroTolerance)
            {
                return null;
            }

            // Baseline's start/end Z carry the source elevation:
            //   start.Z = SRC(t0).Z
            //   end.Z   = SRC(t1).Z
            double zAtStart = trimmedSource.PointAtStart.Z;
            double zAtEnd = trimmedSource.PointAtEnd.Z;

            // Example: a trimmed span with horizontal length 4 running from Z=0 to Z=3 gives a
            // line from (0,0,0) to (4,0,3) with domain (t0, t1).
            return new LineCurve(new Point3d(0.0, 0.0, zAtStart), new Point3d(len, 0.0, zAtEnd))
            {
                Domain = new Interval(t0, t1)
            };
        }

        public Curve TargetCurve
        {
            get => this.m_target_curve;
            set
            {
                // The curve is compared by reference, so assigning the same instance does not
                // recompute.
                if (this.m_target_curve != value)
                {
                    this.m_target_curve = value;
                    RaisePropertyChanged(nameof(TargetCurve));
                    OnParametersChanged();
                }
            }
        }

        private bool m_use_span_percent;

        public bool UseSpanPercent
        {
            get => this.m_use_span_percent;
            set
            {
                if (this.SetProperty<bool>(value, ref this.m_use_span_percent, nameof(UseSpanPercent)))
                {
                    // The span mode in the parameters follows this flag. The listed values are
                    // re-notified because their units change.
                    this.m_parameters.SpanLengthMode = this.m_use_span_percent ? ArrayCurveSpanLengthMode.Percentage : ArrayCurveSpanLengthMode.CurveLength;
                    RaisePropertyChanged(nameof(CurveDomainMax));
                    RaisePropertyChanged(nameof(StartPercent));
                    RaisePropertyChanged(nameof(EndPercent));
                    RaisePropertyChanged(nameof(StartLength));
                    RaisePropertyChanged(nameof(EndLength));
                }
            }
        }

        /// <summary>
        /// Arc length from the domain start to StartLocation, measured on the whole curve.
        /// </summary>
        public double StartLength
        {
            get => LengthFromT(StartLocation);
            set
            {
                // The length is converted to a curve parameter, then goes through StartLocation's
                // clamping and recompute.
                StartLocation = TFromLength(value);
                RaisePropertyChanged(nameof(StartLength));
            }
        }

        public double EndLength
        {
            get => LengthFromT(EndLocation);
            set
            {
                EndLocation = TFromLength(value);
                RaisePropertyChanged(nameof(EndLength));
            }
        }

        public double CurveLength
        {
            get
            {
                if (TargetCurve == null)
                    return 0.0;

                double len = TargetCurve.GetLength();
                // Lengths that are NaN, infinite or negative are reported as 0.
                if (!RhinoMath.IsValidDouble(len) || len < 0.0)
                    return 0.0;

                return len;
            }
        }

        /// <summary>
        /// The UI upper limit is 100 in percent mode, and otherwise the full curve length.
        /// </summary>
        public double CurveDomainMax => this.UseSpanPercent ? 100.0 : this.CurveLength;

        // T corresponding max. RepeatSegments + SnapToKinks → first discontinuity; otherwise full domain.
        public double ActiveDomainMaxT
        {
            get
            {
                if (TargetCurve == null) return 0.0;
                Interval dom = TargetCurve.Domain;
                // Example: with both SnapToKinks and RepeatSegments set on a curve with domain
                // [0,3] and a corner at 1, the maximum is 1. If either is off, the maximum is 3.
                if (!this.SnapToKinks || !this.RepeatSegments)
                {
                    return dom.Max;
                }
                if (TargetCurve.GetNextDiscontinuity(Continuity.G1_continuous,
                                                     dom.Min, dom.Max,
                                                     out double firstDisc))
                {
                    return firstDisc;
                }
                return dom.Max;
            }
        }

        // Length corresponding max.
        public double ActiveCurveLengthMax
        {
            get
            {
                if (TargetCurve == null) return 0.0;
                // This is the arc length from the domain start to ActiveDomainMaxT.
                return TargetCurve.GetLength(new Interval(TargetCurve.Domain.Min, ActiveDomainMaxT));
            }
        }

        // Percent row max — always 100.
        public double ActivePercentMax => 100.0;

        private double LengthFromT(double t)
        {
            if (TargetCurve == null)
                return 0.0;

            Interval domain = TargetCurve.Domain;
            // The parameter is clamped into the domain before measuring, so values outside it give
            // 0 or the full length.
            double clamped = t;
            if (clamped < domain.Min) clamped = domain.Min;
            if (clamped > domain.Max) clamped = domain.Max;

            double len = TargetCurve.GetLength(new Interval(domain.Min, clamped));
            if (!RhinoMath.IsValidDouble(len) || len < 0)
            {
                return 0.0;
            }
            return len;
        }

        /// <summary>
        /// Maps an arc length to a curve parameter. The length is clamped into [0, total] and
        /// converted with LengthParameter, and the result is clamped into the domain.
        /// </summary>
        private double TFromLength(double length)
        {
            if (this.TargetCurve == null)
                return 0.0;

            Interval domain = this.TargetCurve.Domain;
            double total = this.CurveLength;
            if (!RhinoMath.IsValidDouble(length)) length = 0.0;
            if (length < 0.0) length = 0.0;
            if (total > 0.0 && length > total) length = total;

            if (this.TargetCurve.LengthParameter(length, out double t) && RhinoMath.IsValidDouble(t))
            {
                if (t < domain.Min) t = domain.Min;
                if (t > domain.Max) t = domain.Max;
                return t;
            }

            // If LengthParameter fails, a non-positive length maps to the domain start and
            // anything else maps to the domain end.
            return length <= 0.0 ? domain.Min : domain.Max;
        }

        public double StartLocation
        {
            get => this.m_parameters.StartLocation;
            set
            {
                // Only an upper limit, ActiveDomainMaxT, is applied. Values below the domain start
                // are stored as given.
                double clamped = value;
                if (this.TargetCurve != null)
                {
                    double maxT = ActiveDomainMaxT;
                    if (clamped > maxT) clamped = maxT;
                }
                this.m_parameters.StartLocation = clamped;
                RaisePropertyChanged(nameof(StartPercent));
                RaisePropertyChanged(nameof(StartLength));
                RaisePropertyChanged(nameof(StartLocation));
                OnParametersChanged();
            }
        }

        public double StartPercent
        {
            get
            {
                if (this.TargetCurve == null)
                    return 0.0;

                // In length mode this property shows the arc length, so one UI field serves both
                // units.
                if (!this.UseSpanPercent)
                {
                    return StartLength;
                }

                double t0 = this.TargetCurve.Domain.Min;
                double maxT = ActiveDomainMaxT;
                double denom = maxT - t0;
                if (denom <= RhinoMath.ZeroTolerance) return 0.0;
                // Example: domain [0,10], first kink at 4 with RepeatSegments and SnapToKinks,
                // StartLocation 1, giving (1-0)/4×100 = 25%.
                return (this.StartLocation - t0) / denom * 100.0;
            }
            set
            {
                if (this.TargetCurve == null)
                    return;

                // The current percent only decides whether the value changed; the value actually
                // used is read back from StartLocation.
                double start_percent = this.StartPercent;
                // The ref target is a local copy, so SetProperty only serves as a change test and
                // notification here. No field is stored.
                if (this.SetProperty(value, ref start_percent, nameof(StartPercent)))
                {
                    if (this.UseSpanPercent)
                    {
                        double t0 = this.TargetCurve.Domain.Min;
                        double maxT = ActiveDomainMaxT;
                        double denom = maxT - t0;
                        // Example: 50% on domain [0,10] with maxT 4 sets StartLocation to 2.
                        this.StartLocation = t0 + (value / 100.0) * denom;
                    }
                    else
                    {
                        this.StartLocation = this.TFromLength(value);
                    }
                }
            }
        }

        public double EndLocation
        {
            get => this.m_parameters.EndLocation;
            set
            {
                double clamped = value;
                if (this.TargetCurve != null)
                {
                    double maxT = ActiveDomainMaxT;
                    if (clamped > maxT) clamped = maxT;
                }
                this.m_parameters.EndLocation = clamped;
                RaisePropertyChanged(nameof(EndPercent));
                RaisePropertyChanged(nameof(EndLength));
                RaisePropertyChanged(nameof(EndLocation));
                OnParametersChanged();
            }
        }

        public double EndPercent
        {
            get
            {
                // Without a curve, the end defaults to 100 (the full span), to match a start of 0.
                if (this.TargetCurve == null)
                    return 100.0;

                if (!this.UseSpanPercent)
                {
                    return EndLength;
                }

                double t0 = this.TargetCurve.Domain.Min;
                double maxT = ActiveDomainMaxT;
                double denom = maxT - t0;
                if (denom <= RhinoMath.ZeroTolerance) return 100.0;
                return (this.EndLocation - t0) / denom * 100.0;
            }
            set
            {
                if (this.TargetCurve == null)
                    return;

                double end_percent = this.EndPercent;
                if (this.SetProperty(value, ref end_percent, nameof(EndPercent)))
                {
                    if (this.UseSpanPercent)
                    {
                        double t0 = this.TargetCurve.Domain.Min;
                        double maxT = ActiveDomainMaxT;
                        double denom = maxT - t0;
                        this.EndLocation = t0 + (value / 100.0) * denom;
                    }
                    else
                    {
                        this.EndLocation = this.TFromLength(value);
                    }
                }
            }
        }

        public double ObjectCount
        {
            get { return m_parameters.ObjectCount; }
            set
            {
                // Math.Round uses round-half-to-even, so 2.5 becomes 2 and 3.5 becomes 4. The
                // result is then clamped to the range 0 to 100000.
                int ivalue = (int)Math.Round(value);
                if (ivalue < 0) ivalue = 0;
                if (ivalue > 100000) ivalue = 100000;

                if (m_parameters.ObjectCount != ivalue)
                {
                    m_parameters.ObjectCount = ivalue;
                    RaisePropertyChanged(nameof(ObjectCount));
                    RaisePropertyChanged(nameof(DisplayedObjectCount));
                    // Spacing and its enabled state depend on the count, so they are re-notified
                    // after the recompute.
                    OnParametersChanged();

                    RaisePropertyChanged(nameof(Spacing));
                    RaisePropertyChanged(nameof(SpacingDisplay));
                    RaisePropertyChanged(nameof(SpacingControlEnabled));
                }
            }
        }

        // Count of 0 means automatic; then the number of computed transforms is shown.
        public int DisplayedObjectCount
        {
            get
            {
                if (this.m_parameters.ObjectCount > 0)
                    return this.m_parameters.ObjectCount;

                // With the count set to automatic, the number of cached grip transforms is shown.
                if (this.GripTransforms != null)
                    return this.GripTransforms.Count;

                return 0;
            }
        }

        public double Spacing
        {
            get { return m_parameters.Spacing; }
            set
            {
                var newSpacing = value;

                // Changes within ZeroTolerance are ignored, which avoids recomputes from rounding
                // in the number box.
                if (Math.Abs(m_parameters.Spacing - newSpacing) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.Spacing = newSpacing;
                    RaisePropertyChanged(nameof(Spacing));
                    RaisePropertyChanged(nameof(SpacingDisplay));
                    RaisePropertyChanged(nameof(SpacingMinValue));
                    OnParametersChanged();
                    RaisePropertyChanged(nameof(SpacingControlEnabled));
                }
            }
        }

        public double SpacingMinValue
        {
            get
            {
                // In percent mode the lower limit is given in display units, that is -99%.
                if (m_spacing_mode)
                    return -99.0;

                // Absolute mode: spacing may go down to 99% of the start size (pieces overlap).
                double ySize = m_parameters.Y.Start;
                if (!RhinoMath.IsValidDouble(ySize)) ySize = 0.0;
                // Example: with a Y start size of 10, the lowest absolute spacing is -9.9.
                return -(ySize * 0.99);
            }
        }

        public double SpacingMaxValue
        {
            get { return double.MaxValue; }
        }

        public double SpacingIncrement
        {
            get
            {
                if (!m_spacing_mode) return 0.1;
                return 1.0;
            }
        }

        public int SpacingDecimalPlaces
        {
            // Percent values are shown as whole numbers, and absolute values with three decimals.
            get { return m_spacing_mode ? 0 : 3; }
        }

        // Display value: percent mode → Spacing×100, absolute → Spacing.
        public double SpacingDisplay
        {
            get
            {
                if (m_spacing_mode)
                    return m_parameters.Spacing * 100.0;
                else
                    return m_parameters.Spacing;
            }
            set
            {
                // While SpacingMode is switching, a value written back by the UI in the old units
                // is ignored. Otherwise it would be read in the new units.
                if (m_is_spacing_mode_toggle)
                    return;

                if (m_spacing_mode)
                    Spacing = value / 100.0;
                else
                    Spacing = value;
            }
        }

        public bool SpacingMode
        {
            get
            {
                return m_spacing_mode;
            }
            set
            {
                if (value == m_spacing_mode)
                    return;

                // Convert spacing between a fraction of the start size and world units.
                double ySize = m_parameters.Y.Start;
                if (!RhinoMath.IsValidDouble(ySize) || ySize <= RhinoMath.ZeroTolerance)
                    ySize = 0.0;

                double curveSpacing = m_parameters.Spacing;
                double newMultiplier;
                if (value) // switching to Percent
                {
                    // Example: with a Y start size of 10 and an absolute spacing of 2, the
                    // fraction is 0.2, shown as 20%. Switching back gives 0.2×10 = 2. A zero start
                    // size gives 0 in both directions.
                    newMultiplier = ySize > 0.0 ? curveSpacing / ySize : 0.0;
                    if (newMultiplier < -0.99) newMultiplier = -0.99;
                }
                else // switching to Absolute
                {
                    newMultiplier = curveSpacing * ySize;
                    double sysMin = -(ySize * 0.99);
                    if (newMultiplier < sysMin) newMultiplier = sysMin;
                }
                // The guard is raised before the mode and limits change, and it stays up until the
                // converted Spacing and its display have been notified.
                m_is_spacing_mode_toggle = true;
                m_spacing_mode = value;
                m_parameters.SpacingMode = m_spacing_mode ? ArrayCurveSpacingMode.Percentage : ArrayCurveSpacingMode.Fixed;
                RaisePropertyChanged(nameof(SpacingMinValue));
                RaisePropertyChanged(nameof(SpacingMaxValue));
                RaisePropertyChanged(nameof(SpacingIncrement));
                RaisePropertyChanged(nameof(SpacingDecimalPlaces));

                // Set number box value and recalculate
                this.Spacing = newMultiplier;

                RaisePropertyChanged(nameof(SpacingDisplay));

                m_is_spacing_mode_toggle = false;

                RaisePropertyChanged(nameof(SpacingMode));
            }
        }

        private bool m_is_spacing_mode_toggle = false;

        public bool RelaxSpacing
        {
            get => this.m_parameters.RelaxSpacing;
            set
            {
                if (this.m_parameters.RelaxSpacing != value)
                {
                    this.m_parameters.RelaxSpacing = value;
                    RaisePropertyChanged(nameof(RelaxSpacing));
                    RaisePropertyChanged(nameof(SpacingControlEnabled));
                    OnParametersChanged();
                }
            }
        }

        // Spacing is disabled in Between mode, and under Relax when a fixed count is set.
        public bool SpacingControlEnabled => !IsBetweenMode &&
                                              (!this.RelaxSpacing || !(this.ObjectCount > 0));

        /// <summary>
        /// An axis whose source box size is at or below this threshold counts as having no size,
        /// and its size controls are disabled.
        /// </summary>
        private readonly double m_min_value = 0.0001;
        private double m_box_x;
        private double m_box_y;
        private double m_box_z;

        public bool YEnableStartSizeControls => m_box_y > m_min_value;
        public bool YEnableMidSizeControls => m_box_y > m_min_value && YUseMidSize;
        public bool YEnableEndSizeControls => m_box_y > m_min_value && YUseEndSize;

        public double YStartSize
        {
            get => m_parameters.Y.Start;
            set => SetStartSize(Axis.Y, value);
        }

        public bool YUseMidSize
        {
            get => m_parameters.Y.MidEnabled;
            set
            {
                // There is no equality check, so each assignment raises notifications and rebuilds
                // grips. Turning mid off resets Y mid to Y start, and it resets X and Z as well in
                // 3D scaling.
                m_parameters.Y.MidEnabled = value;
                if (!value)
                {
                    m_parameters.Y.Mid = m_parameters.Y.Start;
                    RaisePropertyChanged(nameof(YMidSize));
                }

                // The X and Z mid flags always follow Y, so the three axes share one mid-size
                // switch.
                XUseMidSize = value;
                ZUseMidSize = value;
                if (IsScale3D && !value)
                {
                    m_parameters.X.Mid = m_parameters.X.Start;
                    m_parameters.Z.Mid = m_parameters.Z.Start;
                    RaisePropertyChanged(nameof(XMidSize));
                    RaisePropertyChanged(nameof(ZMidSize));
                }
                RaisePropertyChanged(nameof(YUseMidSize));
                // Grips are rebuilt because whether a mid-size grip exists depends on this flag.
                CreateGrips();
                OnParametersChanged();
                RaisePropertyChanged(nameof(YMidEnabled));
            }
        }

        public double YMidSize
        {
            get => m_parameters.Y.Mid;
            set
            {
                // Edits on an axis with no usable source size are ignored.
                if (m_box_y <= m_min_value) return;
                SetMidSize(Axis.Y, value);
            }
        }

        public bool YMidEnabled
        {
            get => YUseStartSize && YUseMidSize;
        }
        public bool YEndEnabled
        {
            get => YUseStartSize && YUseEndSize;
        }

        public bool ZUseStartSize
        {
            get => m_box_z > m_min_value;
        }
        public bool YUseStartSize
        {
            get => m_box_y > m_min_value;
        }
        public bool XUseStartSize
        {
            get => m_box_x > m_min_value;
        }

        public bool YUseEndSize
        {
            get => m_parameters.Y.EndEnabled;
            set
            {
                if (m_parameters.Y.EndEnabled == value)
                    return;

                m_parameters.Y.EndEnabled = value;
                if (!value)
                {
                    if (Math.Abs(m_parameters.Y.End - m_parameters.Y.Start) > RhinoMath.ZeroTolerance)
                    {
                        // Turning the end size off collapses each end value back to its start
                        // value, so the size no longer varies along the array. X and Z are handled
                        // only in 3D scaling.
                        YEndSize = YStartSize;
                        RaisePropertyChanged(nameof(YEndSize));
                    }
                    if (IsScale3D && Math.Abs(m_parameters.X.End - m_parameters.X.Start) > RhinoMath.ZeroTolerance)
                    {
                        XEndSize = XStartSize;
                        RaisePropertyChanged(nameof(XEndSize));
                    }
                    if (IsScale3D && Math.Abs(m_parameters.Z.End - m_parameters.Z.Start) > RhinoMath.ZeroTolerance)
                    {
                        ZEndSize = ZStartSize;
                        RaisePropertyChanged(nameof(ZEndSize));
                    }
                }

                // The X and Z end flags follow Y, as the mid flags do.
                ZUseEndSize = XUseEndSize = value;

                RaisePropertyChanged(nameof(YEndEnabled));
                RaisePropertyChanged(nameof(YUseEndSize));
                OnParametersChanged();
            }
        }

        public double YEndSize
        {
            get => m_parameters.Y.End;
            set
            {
                if (m_box_y <= m_min_value) return;
                SetEndSize(Axis.Y, value);
            }
        }

        public double XStartSize
        {
            get => m_parameters.X.Start;
            set => SetStartSize(Axis.X, value);
        }

        public double XMidSize
        {
            get => m_parameters.X.Mid;
            set
            {
                if (m_box_x <= m_min_value) return;
                SetMidSize(Axis.X, value);
            }
        }
        /// <summary>
        /// There is a single parameter instance for the view model's whole lifetime.
        /// ParametersForCurve returns it as is for the primary, so callers share and can see every
        /// edit.
        /// </summary>
        private readonly ArrayCurveAdvancedParameters m_parameters = new ArrayCurveAdvancedParameters();
        private RhinoObject[] m_selected_rhino_objects = Array.Empty<RhinoObject>();
        private Guid m_selected_block_id = Guid.Empty;
        private List<string> m_block_list = new List<string>();
        /// <summary>
        /// Object size is on at start, so sizes are taken from the source until the user overrides
        /// them.
        /// </summary>
        private bool m_use_object_size = true;

        // Private alignment fields for logic
        private ArrayCurveVerticalAlignmentMode m_doc_v_align = ArrayCurveVerticalAlignmentMode.Center;
        private ArrayCurveHorizontalAlignmentMode m_doc_h_align = ArrayCurveHorizontalAlignmentMode.Center;
        private ArrayCurveVerticalAlignmentMode m_block_v_align = ArrayCurveVerticalAlignmentMode.Center;
        private ArrayCurveHorizontalAlignmentMode m_block_h_align = ArrayCurveHorizontalAlignmentMode.Center;

        private Point3d m_selected_object_bounding_box_center = Point3d.Origin;

        private int m_vertical_alignment_selected_index = 1;
        private int m_horizontal_alignment_selected_index = 1;

        private double m_width_xy = 1.0;

        private int m_orientation_selected_index;
        private ObjectAttributes m_attributes = null;
        private Guid m_orientation_object_id = Guid.Empty;

        private Guid m_between_reference_instance = Guid.Empty;
        private Guid m_between_orient_object_id = Guid.Empty;

        /// <summary>
        /// Initial count label shown before any transforms have been computed.
        /// </summary>
        private string m_object_count_label = Rhino.UI.Localization.LocalizeString("Auto", 2958) + " ( 0 )";

        /// <summary>
        /// Interactive grips, which ClearGrips and CreateGrips release and recreate whenever the
        /// mode or the mid-size switch changes.
        /// </summary>
        private PointGrip m_start_grip;
        private PointGrip m_end_grip;
        private AxisSizeGrip m_start_size_grip;
        private MidSizeGrip m_mid_size_grip;
        private MidSizeGrip m_mid_size_grip_xneg;
        private MidSizeGrip m_mid_size_grip_zneg;

        private AxisSizeGrip m_start_size_grip_zpos;
        private AxisSizeGrip m_end_size_grip_zpos;

        private AxisSizeGrip m_end_size_grip;
        private VerticalOffsetGrip m_n_offset_grip;
        private RotationGrip m_rotation_grip;
        private SpacingGrip m_spacing_grip;
        private RollGrip m_roll_grip;
        private PitchGrip m_pitch_grip;
        private AxisSizeGrip m_start_size_grip_corner;
        private AxisSizeGrip m_end_size_grip_corner;
        private AxisSizeGrip m_start_size_grip_xneg;
        private AxisSizeGrip m_end_size_grip_xneg;

        private const float DirectionGripRadius = 2f;
        private const float DirectionGripArrowRadius = 4f;

        private const double SnapMinPx = 28.0;

        private GripColorPalette m_palette;
        private int m_palette_fingerprint;
    }
}
