using System;
using System.Drawing;
using System.Linq;

using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        #region X-Size
        public double XEndSize
        {
            get => m_parameters.X.End;
            set
            {
                // X end edits are ignored while the block is flat along X, so the ratio never
                // divides by a degenerate size.
                if (m_box_x <= m_min_value)
                    return;
                SetEndSize(Axis.X, value);
            }
        }
        public bool XUseMidSize
        {
            get => m_parameters.X.MidEnabled;
            set
            {
                if (m_parameters.X.MidEnabled == value) return;
                m_parameters.X.MidEnabled = value;
                // Turning mid off snaps Mid back to Start, so the disabled column shows the value
                // the array actually uses.
                if (!value && Math.Abs(m_parameters.X.Mid - m_parameters.X.Start) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.X.Mid = m_parameters.X.Start;
                    RaisePropertyChanged(nameof(XMidSize));
                }
                RaisePropertyChanged(nameof(XUseMidSize));
                RaisePropertyChanged(nameof(XEnableMidSizeControls));
                OnParametersChanged();
            }
        }
        public bool XUseEndSize
        {
            get => m_parameters.X.EndEnabled;
            set
            {
                if (m_parameters.X.EndEnabled == value) return;
                // End is reset before EndEnabled changes, which is the reverse of the order the
                // mid setter uses.
                if (!value && Math.Abs(m_parameters.X.End - m_parameters.X.Start) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.X.End = m_parameters.X.Start;
                    RaisePropertyChanged(nameof(XEndSize));
                }
                m_parameters.X.EndEnabled = value;
                RaisePropertyChanged(nameof(XUseEndSize));
                RaisePropertyChanged(nameof(XEnableEndSizeControls));
                OnParametersChanged();
            }
        }
        public bool XEnableMidSizeControls => m_box_x > m_min_value && XUseMidSize;
        public bool XEnableEndSizeControls => m_box_x > m_min_value && XUseEndSize;
        #endregion

        #region Z-Size
        public double ZStartSize
        {
            get => m_parameters.Z.Start;
            set => SetStartSize(Axis.Z, value);
        }
        public double ZMidSize
        {
            get => m_parameters.Z.Mid;
            set
            {
                if (m_box_z <= m_min_value)
                    return;
                SetMidSize(Axis.Z, value);
            }
        }
        public double ZEndSize
        {
            get => m_parameters.Z.End;
            set
            {
                if (m_box_z <= m_min_value)
                    return;
                SetEndSize(Axis.Z, value);
            }
        }
        public bool ZUseMidSize
        {
            get => m_parameters.Z.MidEnabled;
            set
            {
                if (m_parameters.Z.MidEnabled == value) return;
                m_parameters.Z.MidEnabled = value;
                if (!value && Math.Abs(m_parameters.Z.Mid - m_parameters.Z.Start) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.Z.Mid = m_parameters.Z.Start;
                    RaisePropertyChanged(nameof(ZMidSize));
                }
                RaisePropertyChanged(nameof(ZUseMidSize));
                RaisePropertyChanged(nameof(ZEnableMidSizeControls));
                OnParametersChanged();
            }
        }
        public bool ZUseEndSize
        {
            get => m_parameters.Z.EndEnabled;
            set
            {
                if (m_parameters.Z.EndEnabled == value) return;
                // The flag is set before ZEndSize is reset. That reset goes through SetEndSize,
                // which applies the uniform ratio to the other enabled axes.
                m_parameters.Z.EndEnabled = value;
                if (!value && Math.Abs(m_parameters.Z.End - m_parameters.Z.Start) > RhinoMath.ZeroTolerance)
                {
                    ZEndSize = ZStartSize;
                    RaisePropertyChanged(nameof(ZEndSize));
                }
                RaisePropertyChanged(nameof(ZUseEndSize));
                RaisePropertyChanged(nameof(ZEnableEndSizeControls));
                OnParametersChanged();
            }
        }

        public bool ZEnableMidSizeControls => m_box_z > m_min_value && ZUseMidSize;
        public bool ZEnableEndSizeControls => m_box_z > m_min_value && ZUseEndSize;
        #endregion

        #region Size Strategy (1D vs 3D)

        /// <summary> True when the user has chosen Scale3D. </summary>
        public bool IsScale3D => m_parameters.ScaleMode == ArrayCurveScaleMode.Uniform;
        /// <summary> True when the user has chosen Scale1D. </summary>
        public bool IsScale1D => m_parameters.ScaleMode == ArrayCurveScaleMode.PerAxis;

        /// <summary>
        /// The selected sizing mode. Drives which editing path the size fields take.
        ///  • Uniform (Scale 3D): one size per column, edits dim on all three axes proportionally.
        ///  • PerAxis (Scale 1D): X, Y, Z all live; edits dim on the typed column only.
        /// Switching modes one-way-syncs X←Y←Z so the new mode starts visually identical.
        /// </summary>
        public ArrayCurveScaleMode ScaleMode
        {
            get => m_parameters.ScaleMode;
            set => ApplyScaleMode(value);
        }

        /// <summary>
        /// Legacy Scale1D bool bound directly to the XAML Scale1DCheckBox.
        /// </summary>
        public bool Scale1D
        {
            get => m_parameters.ScaleMode == ArrayCurveScaleMode.PerAxis;
            set => ApplyScaleMode(value ? ArrayCurveScaleMode.PerAxis : ArrayCurveScaleMode.Uniform);
        }

        /// <summary>
        /// Y is the reference axis. Its mid and end flags are copied to X and Z before any uniform
        /// resync, so all three axes agree on which columns are live.
        /// </summary>
        private void ApplyScaleMode(ArrayCurveScaleMode mode)
        {
            if (m_parameters.ScaleMode == mode) return;
            m_parameters.ScaleMode = mode;
            RaisePropertyChanged(nameof(ScaleMode));
            RaisePropertyChanged(nameof(Scale1D));
            RaisePropertyChanged(nameof(IsScale3D));
            RaisePropertyChanged(nameof(IsScale1D));
            // These assignments go through the X and Z setters, which reset Mid or End to Start
            // when a flag turns off.
            XUseMidSize = ZUseMidSize = YUseMidSize;
            XUseEndSize = ZUseEndSize = YUseEndSize;

            // Only uniform mode re-derives the sizes from the block bounding box. Per-axis mode
            // keeps the values as they are.
            if (IsScale3D)
                SyncAxisUniformFromActiveInput();
            OnParametersChanged();
        }
        #endregion

        #region set all sizes in 3d from the edited axis
        private void SetStartSize(Axis axis, double value)
        {
            // reentrancy guard
            if (m_applying_edits)
            {
                switch (axis)
                {
                    case Axis.X:
                        m_parameters.X.Start = value;
                        break;
                    case Axis.Y:
                        m_parameters.Y.Start = value;
                        break;
                    default:
                        m_parameters.Z.Start = value;
                        break;
                }
                return;
            }

            // If the block is degenerate on the edited axis, the ratio would divide by a near-zero
            // size, so the edit is ignored.
            double refDim = axis switch
            {
                Axis.Y => m_box_y,
                Axis.X => m_box_x,
                _ => m_box_z,
            };
            if (refDim <= m_min_value) return;

            var x = m_parameters.X;
            var y = m_parameters.Y;
            var z = m_parameters.Z;
            ArrayCurveAxisSize target = axis switch
            {
                Axis.X => x,
                Axis.Y => y,
                _       => z,
            };

            // Returning on an unchanged value stops the notifications below from being raised
            // again by a binding echo.
            if (Math.Abs(target.Start - value) <= RhinoMath.ZeroTolerance) return;

            if (IsScale3D)
            {
                // The ratio is measured against the block's own bounding-box size on the edited
                // axis, so the other axes keep the block's proportions. Example: with box 2×4×1
                // and Y start typed as 8, the ratio is 2, so X becomes 4 and Z becomes 2.
                double ratio = value / refDim;

                // edited axis takes the user's value directly, not ratio applied again
                target.Start = value;

                // only scale along the remaining axes proportionally (not edited axis again)
                if (axis != Axis.X && m_box_x > m_min_value) x.Start = m_box_x * ratio;
                if (axis != Axis.Y && m_box_y > m_min_value) y.Start           = m_box_y * ratio;
                if (axis != Axis.Z && m_box_z > m_min_value) z.Start           = m_box_z * ratio;

                // on uniform mode toggle sync mid & end, overriting widget input
                if (!YUseMidSize)
                {
                    x.Mid = x.Start;
                    y.Mid           = y.Start;
                    z.Mid           = z.Start;
                }
                if (!YUseEndSize)
                {
                    x.End = x.Start;
                    y.End           = y.Start;
                    z.End           = z.Start;
                }

                // Re-clamp spacing when user changes size: bigger blocks need
                // more spacing to not overlap.
                RaisePropertyChanged(nameof(SpacingMinValue));
                // In spacing mode the floor is divided by 100 before it is compared with the
                // stored Spacing.
                double floor = m_spacing_mode ? SpacingMinValue / 100.0 : SpacingMinValue;
                if (m_parameters.Spacing < floor) Spacing = floor;
            }
            else
            {
                // Scale 1D: 3d in code, visually 1d
                target.Start = value;
                // Per-axis mode touches only the edited axis. Disabled mid and end follow the new
                // start but never drop below 0.001.
                if (!target.MidEnabled && Math.Abs(target.Mid - value) > RhinoMath.ZeroTolerance)
                    target.Mid = value > 0.001 ? value : 0.001;
                if (!target.EndEnabled && Math.Abs(target.End - value) > RhinoMath.ZeroTolerance)
                    target.End = value > 0.001 ? value : 0.001;
            }

            RaisePropertyChanged(nameof(XStartSize));
            RaisePropertyChanged(nameof(YStartSize));
            RaisePropertyChanged(nameof(ZStartSize));
            RaisePropertyChanged(nameof(XMidSize));
            RaisePropertyChanged(nameof(YMidSize));
            RaisePropertyChanged(nameof(ZMidSize));
            RaisePropertyChanged(nameof(XEndSize));
            RaisePropertyChanged(nameof(YEndSize));
            RaisePropertyChanged(nameof(ZEndSize));
            OnParametersChanged();
        }
        private void SetMidSize(Axis axis, double value)
        {
            if (m_applying_edits)
            {
                switch (axis)
                {
                    case Axis.X:
                        m_parameters.X.Mid = value;
                        break;
                    case Axis.Y:
                        m_parameters.Y.Mid = value;
                        break;
                    default:
                        m_parameters.Z.Mid = value;
                        break;
                }
                return;
            }

            double refDim = axis switch
            {
                Axis.Y => m_box_y,
                Axis.X => m_box_x,
                _ => m_box_z,
            };
            if (refDim <= m_min_value) return;

            var x = m_parameters.X;
            var y = m_parameters.Y;
            var z = m_parameters.Z;
            ArrayCurveAxisSize target = axis switch
            {
                Axis.X => x,
                Axis.Y => y,
                _       => z,
            };

            // edits are blocked while mid is disabled
            if (!target.MidEnabled) return;

            if (Math.Abs(target.Mid - value) <= RhinoMath.ZeroTolerance) return;

            if (IsScale3D)
            {
                // Proportional mid edits reach only the other axes that have mid enabled, so a
                // disabled axis keeps mirroring its Start.
                double ratio = value / refDim;
                target.Mid = value;
                if (axis != Axis.X && x.MidEnabled && m_box_x > m_min_value) x.Mid = m_box_x * ratio;
                if (axis != Axis.Y && y.MidEnabled        && m_box_y > m_min_value) y.Mid          = m_box_y * ratio;
                if (axis != Axis.Z && z.MidEnabled        && m_box_z > m_min_value) z.Mid          = m_box_z * ratio;
            }
            else
            {
                target.Mid = value;
            }

            RaisePropertyChanged(nameof(XMidSize));
            RaisePropertyChanged(nameof(YMidSize));
            RaisePropertyChanged(nameof(ZMidSize));
            OnParametersChanged();
        }
        private void SetEndSize(Axis axis, double value)
        {
            if (m_applying_edits)
            {
                switch (axis)
                {
                    case Axis.X:
                        m_parameters.X.End = value;
                        break;
                    case Axis.Y:
                        m_parameters.Y.End = value;
                        break;
                    default:
                        m_parameters.Z.End = value;
                        break;
                }
                return;
            }

            double refDim = axis switch
            {
                Axis.Y => m_box_y,
                Axis.X => m_box_x,
                _ => m_box_z,
            };
            if (refDim <= m_min_value) return;

            var x = m_parameters.X;
            var y = m_parameters.Y;
            var z = m_parameters.Z;
            ArrayCurveAxisSize target = axis switch
            {
                Axis.X => x,
                Axis.Y => y,
                _       => z,
            };

            if (Math.Abs(target.End - value) <= RhinoMath.ZeroTolerance) return;

            if (IsScale3D)
            {
                // Proportional end edits reach only the other axes that have end enabled, matching
                // the mid rule.
                double ratio = value / refDim;
                target.End = value;
                if (axis != Axis.X && x.EndEnabled && m_box_x > m_min_value) x.End = m_box_x * ratio;
                if (axis != Axis.Y && y.EndEnabled        && m_box_y > m_min_value) y.End          = m_box_y * ratio;
                if (axis != Axis.Z && z.EndEnabled        && m_box_z > m_min_value) z.End          = m_box_z * ratio;
            }
            else
            {
                target.End = value;
            }

            RaisePropertyChanged(nameof(XEndSize));
            RaisePropertyChanged(nameof(YEndSize));
            RaisePropertyChanged(nameof(ZEndSize));
            OnParametersChanged();
        }
        #endregion

        #region mid location
        public double MidpointLocationPercentage
        {
            // stored as a 0..1 fraction of total span; UI binds in percent
            get => m_parameters.MidPosition * 100.0;
            set
            {
                // The percent is clamped to 0..100 and stored as a fraction. Example: 150 is
                // stored as 1.0, and 25 is stored as 0.25.
                double v = Math.Max(0.0, Math.Min(100.0, value)) / 100.0;
                if (Math.Abs(m_parameters.MidPosition - v) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.MidPosition = v;
                    RaisePropertyChanged();
                    OnParametersChanged();
                }
            }
        }
        #endregion

        #region apply block size to all axis
        /// <summary>
        /// re-broadcast X←Y←Z under Scale 3D so newly-shown axes pick up scale.
        /// </summary>
        private void SyncAxisUniformFromActiveInput()
        {
            // Reference block dimension for the "1.0 scale" ratio is the actual
            // block bounding box, NOT the user-typed spacing.
            var bbox = Conduit?.ObjectBoundingBox ?? BoundingBox.Unset;
            // Without a valid bounding box from the conduit there is no reference size, so the
            // stored sizes are left untouched.
            if (!bbox.IsValid) return;

            double rawX = Math.Abs(bbox.Max.X - bbox.Min.X);
            double rawY = Math.Abs(bbox.Max.Y - bbox.Min.Y);
            double rawZ = Math.Abs(bbox.Max.Z - bbox.Min.Z);
            const double tol = RhinoMath.ZeroTolerance;

            // Start sizes
            double startX = m_parameters.X.Start;
            double startY = m_parameters.Y.Start;
            double startZ = m_parameters.Z.Start;
            if (IsScale3D)
                BroadcastScale(ref startX, ref startY, ref startZ, rawX, rawY, rawZ, tol);
            m_parameters.X.Start = startX;
            m_parameters.Y.Start = startY;
            m_parameters.Z.Start = startZ;
            RaisePropertyChanged(nameof(XStartSize));
            RaisePropertyChanged(nameof(YStartSize));
            RaisePropertyChanged(nameof(ZStartSize));

            // Mid sizes — only broadcast effective mid values
            double midX = m_parameters.X.MidEnabled ? m_parameters.X.Mid : m_parameters.X.Start;
            double midY = m_parameters.Y.MidEnabled ? m_parameters.Y.Mid : m_parameters.Y.Start;
            double midZ = m_parameters.Z.MidEnabled ? m_parameters.Z.Mid : m_parameters.Z.Start;
            if (IsScale3D)
                BroadcastScale(ref midX, ref midY, ref midZ, rawX, rawY, rawZ, tol);
            m_parameters.X.Mid = midX;
            m_parameters.Y.Mid = midY;
            m_parameters.Z.Mid = midZ;
            RaisePropertyChanged(nameof(XMidSize));
            RaisePropertyChanged(nameof(YMidSize));
            RaisePropertyChanged(nameof(ZMidSize));

            // End sizes
            double endX = m_parameters.X.EndEnabled ? m_parameters.X.End : m_parameters.X.Start;
            double endY = m_parameters.Y.EndEnabled ? m_parameters.Y.End : m_parameters.Y.Start;
            double endZ = m_parameters.Z.EndEnabled ? m_parameters.Z.End : m_parameters.Z.Start;
            if (IsScale3D)
                BroadcastScale(ref endX, ref endY, ref endZ, rawX, rawY, rawZ, tol);
            m_parameters.X.End = endX;
            m_parameters.Y.End = endY;
            m_parameters.Z.End = endZ;
            RaisePropertyChanged(nameof(XEndSize));
            RaisePropertyChanged(nameof(YEndSize));
            RaisePropertyChanged(nameof(ZEndSize));
        }
        #endregion

        #region Place Control
        public bool CenterObjectsOnCurveEnds
        {
            get => m_parameters.CenterObjectsOnEnds;
            set
            {
                if (m_parameters.CenterObjectsOnEnds == value) return;
                m_parameters.CenterObjectsOnEnds = value;
                RaisePropertyChanged();
                OnParametersChanged();
            }
        }
        #endregion

        #region Orientation Control
        public Guid OrientationObjectId
        {
            get => m_orientation_object_id;
            set
            {
                if (!SetProperty(value, ref m_orientation_object_id))
                    return;
                GetOrientationObject();
            }
        }

        public bool SelectOrientationObjectVisible => OrientationSelectedIndex == 2;

        /// <summary>
        /// id of the geometry that defines the rotation frame. Returns the combo-picked object or
        ///  the placement result when in BetweenExisting mode.
        /// </summary>
        public Guid EffectiveOrientationObjectId
        {
            // In BetweenExisting mode the orientation comes from the placement result, not from
            // the combo selection.
            get => m_parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting
                ? m_between_orient_object_id
                : OrientationObjectId;
        }

        public int OrientationSelectedIndex
        {
            get => m_orientation_selected_index;
            set
            {
                if (!SetProperty(value, ref m_orientation_selected_index))
                    return;

                // reset the flip flag whenever the orientation mode changes
                if (m_parameters.FlipOrientation)
                    m_parameters.FlipOrientation = false;

                // The combo index maps directly onto the orientation enum, so the item order must
                // match the enum order.
                m_parameters.OrientationMode = (ArrayCurveOrientationMode)m_orientation_selected_index;
                RaisePropertyChanged(nameof(SelectOrientationObjectVisible));
                RaisePropertyChanged(nameof(IsBetweenMode));
                RaisePropertyChanged(nameof(CountControlEnabled));
                RaisePropertyChanged(nameof(SpacingControlEnabled));
                OnParametersChanged();
            }
        }

        /// <summary>
        /// True when the Orientation dropdown is in BetweenExisting mode.
        /// </summary>
        public bool IsBetweenMode => m_parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting;

        /// <summary>
        /// True when the user-typed Count input drives the runner. Disabled in BetweenExisting mode.
        /// </summary>
        public bool CountControlEnabled => !IsBetweenMode;
        #endregion

        #region Alignment
        public int VerticalAlignmentSelectedIndex
        {
            get => m_vertical_alignment_selected_index;
            set
            {
                if (!SetProperty(value, ref m_vertical_alignment_selected_index))
                    return;
                m_parameters.VerticalAlignment = ArrayCurveAlignmentHelpers.VerticalFromUiIndex(m_vertical_alignment_selected_index);
                OnParametersChanged();
            }
        }

        public int HorizontalAlignmentSelectedIndex
        {
            get => m_horizontal_alignment_selected_index;
            set
            {
                if (!SetProperty(value, ref m_horizontal_alignment_selected_index))
                    return;
                m_parameters.HorizontalAlignment = ArrayCurveAlignmentHelpers.HorizontalFromUiIndex(m_horizontal_alignment_selected_index);
                OnParametersChanged();
            }
        }

        public bool FlipOrientation
        {
            get { return m_parameters.FlipOrientation; }
            set
            {
                if (m_parameters.FlipOrientation == value) return;
                m_parameters.FlipOrientation = value;
                RaisePropertyChanged();
                OnParametersChanged();
            }
        }
        #endregion

        #region Offset
        public double OffsetN
        {
            get { return m_parameters.NOffset; }
            set
            {
                if (Math.Abs(m_parameters.NOffset - value) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.NOffset = value;
                    RaisePropertyChanged(); OnParametersChanged();
                }
            }
        }

        public double OffsetU
        {
            get { return m_parameters.UOffset; }
            set
            {
                if (Math.Abs(m_parameters.UOffset - value) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.UOffset = value;
                    RaisePropertyChanged(); OnParametersChanged();
                }
            }
        }

        public double OffsetV
        {
            get { return m_parameters.VOffset; }
            set
            {
                if (Math.Abs(m_parameters.VOffset - value) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.VOffset = value;
                    RaisePropertyChanged(); OnParametersChanged();
                }
            }
        }

        public bool OffsetsAsPercent
        {
            get { return m_parameters.OffsetsAsPercentage; }
            set
            {
                if (m_parameters.OffsetsAsPercentage == value) return;

                // Convert the existing UOffset/VOffset/NOffset values BEFORE flipping the
                // flag so the new percent number represents the same world distance the
                // user just saw on the previous units.
                // sample the scaled size at the start of the span
                var scaled = ArrayCurveAdvanced.ScaledSizeAt(
                    m_parameters.StartLocation > m_parameters.EndLocation ? 1.0 : 0.0, m_parameters);
                const double tol = RhinoMath.ZeroTolerance;
                // Turning percent on gives v / size × 100, and turning it off gives v / 100 ×
                // size. Example: a 0.5 offset on an axis of size 2 becomes 25, and 25 converts
                // back to 0.5.
                double ConvertAxis(double v, double axis) =>
                    axis > tol
                        ? (value ? v / axis * 100.0 : v / 100.0 * axis)
                        : v;   // leave the offset alone if that axis is degenerate

                m_parameters.UOffset = ConvertAxis(m_parameters.UOffset, Math.Abs(scaled.X));
                m_parameters.VOffset = ConvertAxis(m_parameters.VOffset, Math.Abs(scaled.Y));
                m_parameters.NOffset = ConvertAxis(m_parameters.NOffset, Math.Abs(scaled.Z));

                // The flag flips only after the conversion, because ConvertAxis picks its
                // direction from the incoming value, not from the stored flag.
                m_parameters.OffsetsAsPercentage = value;

                RaisePropertyChanged(nameof(OffsetsAsPercent));
                RaisePropertyChanged(nameof(OffsetU));
                RaisePropertyChanged(nameof(OffsetV));
                RaisePropertyChanged(nameof(OffsetN));
                OnParametersChanged();
            }
        }
        #endregion

        #region Rotation & Spacing
        public double RotationDegrees
        {
            get { return m_parameters.RotationDegrees; }
            set
            {
                // The angle is rounded to 3 decimals so tiny slider jitter doesn't count as a
                // change and trigger a respace.
                value = Math.Round(value, 3);
                if (Math.Abs(m_parameters.RotationDegrees - value) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.RotationDegrees = value;
                    RaisePropertyChanged();
                    ReclampSpacingForRotationChange();
                }
            }
        }
        public double PitchDegrees
        {
            get { return m_parameters.PitchDegrees; }
            set
            {
                value = Math.Round(value, 3);
                if (Math.Abs(m_parameters.PitchDegrees - value) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.PitchDegrees = value;
                    RaisePropertyChanged();
                    ReclampSpacingForRotationChange();
                }
            }
        }
        public double RollDegrees
        {
            get { return m_parameters.RollDegrees; }
            set
            {
                value = Math.Round(value, 3);
                if (Math.Abs(m_parameters.RollDegrees - value) > RhinoMath.ZeroTolerance)
                {
                    m_parameters.RollDegrees = value;
                    RaisePropertyChanged();
                    ReclampSpacingForRotationChange();
                }
            }
        }

        public bool UseRotationSpacing
        {
            get { return m_parameters.UseRotationSpacing; }
            set
            {
                if (m_parameters.UseRotationSpacing != value)
                {
                    m_parameters.UseRotationSpacing = value;
                    RaisePropertyChanged();
                    ReclampSpacingForRotationChange();
                }
            }
        }

        /// <summary>
        /// Re-applies the current Spacing through the Spacing setter so its
        /// floor (from SpacingMinValue) re-evaluates against the new rotation state.
        /// Forces an OnParametersChanged if the clamp didn't fire also so UI
        /// bound values refresh too
        /// </summary>
        private void ReclampSpacingForRotationChange()
        {
            // Spacing is re-assigned through its own setter so the new floor applies. If nothing
            // changed, consumers are still notified, because rotation affects placement.
            double before = m_parameters.Spacing;
            Spacing = before; // goes through setter; clamps if before < new floor
            if (Math.Abs(m_parameters.Spacing - before) <= RhinoMath.ZeroTolerance)
            {
                // Spacing unchanged. Re-raise OnParametersChanged so consumers refresh
                OnParametersChanged();
            }
        }
        #endregion

        #region Strategy Toggles

        /// <summary>
        /// SnapToKinks toggle. Preserves the user's span fractions across the change
        /// of the active parameter range:
        ///     newStart = ActiveDomainMaxT_new × startFraction
        ///     newEnd   = ActiveDomainMaxT_new × endFraction
        /// </summary>
        public bool SnapToKinks
        {
            get => m_parameters.SnapToKinks;
            set
            {
                if (m_parameters.SnapToKinks == value) return;
                // The old active max has to be read before the mode flips, because
                // ActiveDomainMaxT depends on it.
                double oldMax = ActiveDomainMaxT;
                m_parameters.SnapToKinks = value;
                RaisePropertyChanged();

                PreserveSpanFractionAcrossActiveRange(oldMax);

                // Range labels show the active max for the selected mode
                RaisePropertyChanged(nameof(ActiveDomainMaxT));
                RaisePropertyChanged(nameof(ActiveCurveLengthMax));
                RaisePropertyChanged(nameof(StartPercent));
                RaisePropertyChanged(nameof(EndPercent));
                OnParametersChanged();
            }
        }
        public bool UseObjectSize
        {
            get => m_use_object_size;
            set
            {
                SetProperty(value, ref m_use_object_size);
                // Turning the option on pulls sizes from the geometry. Turning it off keeps the
                // current values but still refreshes.
                if (value)
                    ApplyGeometrySizeToValues();
                OnParametersChanged();
            }
        }

        /// <summary>
        /// RepeatSegments toggle. Counterpart of SnapToKinks: switches the kink handling
        /// mode and, when the value changed, preserves the user's span fractions
        /// across the new active range.
        /// </summary>
        public bool RepeatSegments
        {
            get => m_repeat_segments;
            set
            {
                // oldMax is read before the kink mode changes. The mode is written even when the
                // value is unchanged, but the span is rescaled only on a real change.
                double oldMax = ActiveDomainMaxT;
                var changed = SetProperty(value, ref m_repeat_segments);
                m_parameters.ArrayCurveKinkMode =
                    value ? ArrayCurveKinkHandlingMode.RepeatPerSegment : ArrayCurveKinkHandlingMode.SnapAndDistribute;
                if (changed) PreserveSpanFractionAcrossActiveRange(oldMax);

                // Range labels show the active max for the toggled mode
                RaisePropertyChanged(nameof(ActiveDomainMaxT));
                RaisePropertyChanged(nameof(ActiveCurveLengthMax));
                RaisePropertyChanged(nameof(StartPercent));
                RaisePropertyChanged(nameof(EndPercent));
                OnParametersChanged();
            }
        }

        /// <summary>
        /// Preserves the user's span fractions on a toggle event.
        /// The fraction f_start = (StartLocation - min) / oldSpan is kept, so that
        /// StartLocation = min + f_start * newSpan (likewise for the end).
        /// Skips when either span is near-zero (no span to scale).
        /// </summary>
        private void PreserveSpanFractionAcrossActiveRange(double oldMaxT)
        {
            if (TargetCurve == null)
                return;

            double paramMin = TargetCurve.Domain.Min;
            double oldSpan = oldMaxT - paramMin;
            double newSpan = ActiveDomainMaxT - paramMin;
            // A near-zero span on either side would make the fraction meaningless or divide by
            // zero, so locations are left as they are.
            if (oldSpan <= RhinoMath.ZeroTolerance || newSpan <= RhinoMath.ZeroTolerance)
                return;

            // Fractions are clamped to 0..1. Example: domain 0..10, old max 10, new max 4, start 5
            // gives a fraction of 0.5 and a new start of 2.
            double startFrac = Math.Max(0.0, Math.Min(1.0, (m_parameters.StartLocation - paramMin) / oldSpan));
            double endFrac = Math.Max(0.0, Math.Min(1.0, (m_parameters.EndLocation - paramMin) / oldSpan));
            StartLocation = paramMin + startFrac * newSpan;
            EndLocation = paramMin + endFrac * newSpan;
        }
        #endregion

        #region Mid placement transform + UI conduit
        /// <summary>
        /// Gets the Transform of the Default Instance 
        /// </summary>
        /// <returns></returns>
        private Transform GetMidPlacementTransform()
        {
            if (GripTransforms == null || GripTransforms.Count == 0)
                return Transform.Identity;

            double pos = m_parameters.MidPosition;
            if (pos < 0) pos = 0; if (pos > 1) pos = 1;
            int last = GripTransforms.Count - 1;
            int idx = (int)Math.Round(last * pos);
            if (idx < 0) idx = 0; if (idx > last) idx = last;

            var t = GripTransforms[idx];
            if (!t.IsValid) t = Transform.Identity;
            return t;
        }

        /// <summary>
        /// Gets the mid placement transform, computes the orientation based on the selected plane mode
        /// </summary>
        /// <returns></returns>
        private Transform GetMidSpanTransform()
        {
            if (TargetCurve == null)
                return Transform.Identity;

            // Resolve the span endpoints in arc length so the midpoint is measured
            // along the real curve distance.
            double cStart = TargetCurve.GetLength(new Interval(TargetCurve.Domain.Min, StartLocation));
            double cEnd = TargetCurve.GetLength(new Interval(TargetCurve.Domain.Min, EndLocation));

            double lower = Math.Min(cStart, cEnd);
            double span = Math.Max(cStart, cEnd) - lower;
            if (span <= RhinoMath.ZeroTolerance)
                return Transform.Identity;

            double mid = 0.5;
            // A reversed span mirrors the fraction. At 0.5 it stays 0.5, but any other fraction
            // would be measured from the other end.
            if (StartLocation > EndLocation) mid = 1.0 - mid;

            double midLength = lower + mid * span;

            // arc length into its curve parameter
            double t;
            if (!TargetCurve.LengthParameter(midLength, out t))
                t = TargetCurve.Domain.Mid;  // fall back to curve domain center

            // Frame at that location on curve
            if (!TargetCurve.PerpendicularFrameAt(t, out var pl))
                return Transform.Identity;

            // plane whose X axis follows the curve tangent and whose Y axis is the frame's X axis
            var instPlane = new Plane(pl.Origin, pl.ZAxis, pl.XAxis);

            // Align block Z axis to orientation geometry
            if (EffectiveOrientationObjectId != Guid.Empty)
            {
                // Sample the orientation geometry at the block's placement origin
                var desired = GetOrientationNormal(instPlane.Origin);
                // FlipOrientation reverses the target axis so the block points the
                // opposite way along the orientation geometry's normal/direction
                if (m_parameters.FlipOrientation)
                    desired = -desired;
                var currentBlockNormal = instPlane.ZAxis;

                // When the normals are already parallel, the cross product is zero and has no
                // axis. Antiparallel normals also produce no rotation because the cross length is
                // near zero.
                if (currentBlockNormal.IsParallelTo(desired, RhinoMath.ZeroTolerance) != 1)
                {
                    // Build the rotation that maps currentBlockNormal onto desired.
                    // VectorAngle gives the minimal angle; CrossProduct gives the axis.
                    Vector3d cross = Vector3d.CrossProduct(currentBlockNormal, desired);
                    if (cross.IsValid && cross.Length > RhinoMath.ZeroTolerance)
                    {
                        double angle = Vector3d.VectorAngle(currentBlockNormal, desired);
                        instPlane.Rotate(angle, cross, instPlane.Origin);
                    }
                }
            }

            // in-plane offset in world units
            // Percentage option: U/V/N are interpreted as % of the scaled
            // block dims at the middle of the span.
            double offU = m_parameters.UOffset;
            double offV = m_parameters.VOffset;
            double offN = m_parameters.NOffset;
            // Percentage offsets are taken of the scaled size at the middle of the span (0.5).
            // Example: U 10% with a scaled X of 3 gives 0.3.
            if (m_parameters.OffsetsAsPercentage)
            {
                var dims = ArrayCurveAdvanced.ScaledSizeAt(0.5, m_parameters);
                offU *= dims.X / 100.0;
                offV *= dims.Y / 100.0;
                offN *= dims.Z / 100.0;
            }

            Point3d baseOrigin = instPlane.Origin;
            // Offsets are applied along the oriented plane's axes before any yaw, pitch or roll,
            // so the rotations don't move the offset direction.
            instPlane.Origin = baseOrigin + instPlane.XAxis * offU;
            instPlane.Origin += instPlane.YAxis * offV;
            instPlane.Origin += instPlane.ZAxis * offN;

            // ---- Rotation angle tweaks (after offsets) ----

            // Yaw => rotate around the Z axis (Vertical)
            if (Math.Abs(m_parameters.RotationDegrees) > RhinoMath.ZeroTolerance)
                instPlane.Rotate(RhinoMath.ToRadians(m_parameters.RotationDegrees), instPlane.ZAxis);

            // Pitch => rotate around the Y axis (Horizontal)
            // after the Z rotation above
            if (Math.Abs(m_parameters.PitchDegrees) > RhinoMath.ZeroTolerance)
                instPlane.Rotate(RhinoMath.ToRadians(m_parameters.PitchDegrees), instPlane.YAxis);

            // Roll => rotate around the X axis after yaw and pitch
            if (Math.Abs(m_parameters.RollDegrees) > RhinoMath.ZeroTolerance)
                instPlane.Rotate(RhinoMath.ToRadians(m_parameters.RollDegrees), instPlane.XAxis);

            // Maps the world XY plane onto the instance plane, so the block's local axes follow
            // the computed frame.
            return Transform.PlaneToPlane(Plane.WorldXY, instPlane);
        }

        #endregion

        #region Document Blocks
        private void RefreshBlockList()
        {
            var doc = Document;
            if (doc == null)
            {
                m_block_list.Clear();
                return;
            }
            // An empty definition table leaves the existing list unchanged, unlike the
            // null-document case, which clears it.
            if (doc.InstanceDefinitions.Count == 0)
                return;

            // Snapshot the names of the non-deleted, non-reference blocks, sorted by name
            m_block_list = doc.InstanceDefinitions
                .Where(id => !id.IsDeleted && !id.IsReference)
                .OrderBy(c => c.Name)
                .Select(id => id.Name)
                .ToList();
            RaisePropertyChanged(nameof(BlockList));

            // default in combo-box selection to "First block in list"
            if (m_block_list.Count > 0)
                BlockSelectedIndex = 0;
        }
        private string GetBlockNameById(Guid id)
        {
            var doc = Document;
            if (doc == null)
                return null;

            var def = doc.InstanceDefinitions.FindId(id);
            return def?.Name;
        }

        private Guid GetBlockIdByName(string name)
        {
            var doc = Document;
            if (doc == null || string.IsNullOrEmpty(name))
                return Guid.Empty;

            var def = doc.InstanceDefinitions.Find(name);
            return def?.Id ?? Guid.Empty;
        }
        #endregion

        #region Computing 

        /// <summary>
        /// Helper function for legibility between block names and fillcolors
        /// </summary>
        /// <param name="bg"></param>
        /// <returns></returns>
        public Color TextColor(Color bg)
        {
            // Weighted brightness from 0 to 255 with weights 0.299, 0.587 and 0.114. Example: pure
            // red (255,0,0) gives 76, so the text colour is white.
            int brightness = (bg.R * 299 + bg.G * 587 + bg.B * 114) / 1000;
            return (brightness < 128) ? Color.White : Color.Black;
        }
        public bool IsComputing => m_computing;
        #endregion
    }
}
