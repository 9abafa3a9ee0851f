/*
 * Provides the size grip that resizes arrayed objects along one object axis, or along Y and Z
 * together at a corner, at either the start or the end of the array. BuildPopupInputs makes the
 * grip's numeric popup fields and binds them to the view model's start or end size properties.
 * GetPrimaryAxisSize and SetPrimaryAxisSize read and write the size this grip drives. For start
 * grips on a single axis they go through the m_get_size and m_set_size delegates.
 * UpdateGripLocation picks a placement transform and sets the grip point, direction and drag
 * constraint line from the transformed object pivot. Every call made while not dragging first
 * clears the shared drag and latch fields.
 */
using rg = Rhino.Geometry;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Display;
using Rhino.UI.Controls;



namespace Commands.Commands.ArrayCurveAdvanced
{
	public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        private partial class AxisSizeGrip : DirectionGripUserInterfaceObject
        {
            /// <summary>
            /// Corner grips get three labelled fields, X, Y and Z, and axis grips get one
            /// unlabelled field. End grips bind Value to the End sizes, and start grips bind it to
            /// the Start sizes. Enabled binds to each axis's own flag property, whose names differ
            /// per axis and per end, so keep the pairs as written when adding an axis.
            /// </summary>
            private IReadOnlyList<GripPopupInput> BuildPopupInputs()
            {
                if (m_axis_dir == AxisDirection.Corner)
                {
                    if (m_is_end_grip)
                    {
                        return new[]
                        {
                            SizeInput("X:", n =>
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XEndSize);
                                n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XEnableEndSizeControls);
                            }),
                            SizeInput("Y:", n =>
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YEndSize);
                                n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YEndEnabled);
                            }),
                            SizeInput("Z:", n =>
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZEndSize);
                                n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZEnableEndSizeControls);
                            })
                        };
                    }

                    return new[]
                    {
                        SizeInput("X:", n =>
                        {
                            n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XStartSize);
                            n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XUseStartSize);
                        }),
                        SizeInput("Y:", n =>
                        {
                            n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YStartSize);
                            n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YUseStartSize);
                        }),
                        SizeInput("Z:", n =>
                        {
                            n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZStartSize);
                            n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZUseStartSize);
                        })
                    };
                }

                // MinusX maps to X, PlusY maps to Y, and MinusZ and PlusZ share the Z properties.
                // Any other direction falls through to Y, so it behaves like PlusY.
                switch (m_axis_dir)
                {
                    case AxisDirection.MinusX:
                        if (m_is_end_grip)
                        {
                            return new[]
                            {
                                SizeInput(null, n =>
                                {
                                    n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XEndSize);
                                    n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XEnableEndSizeControls);
                                })
                            };
                        }

                        return new[]
                        {
                            SizeInput(null, n =>
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XStartSize);
                                n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XUseStartSize);
                            })
                        };

                    case AxisDirection.PlusY:
                        if (m_is_end_grip)
                        {
                            return new[]
                            {
                                SizeInput(null, n =>
                                {
                                    n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YEndSize);
                                    n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YEndEnabled);
                                })
                            };
                        }

                        return new[]
                        {
                            SizeInput(null, n =>
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YStartSize);
                                n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YUseStartSize);
                            })
                        };

                    case AxisDirection.MinusZ:
                    case AxisDirection.PlusZ:
                        if (m_is_end_grip)
                        {
                            return new[]
                            {
                                SizeInput(null, n =>
                                {
                                    n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZEndSize);
                                    n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZEnableEndSizeControls);
                                })
                            };
                        }

                        return new[]
                        {
                            SizeInput(null, n =>
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZStartSize);
                                n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZUseStartSize);
                            })
                        };

                    default:
                        if (m_is_end_grip)
                        {
                            return new[]
                            {
                                SizeInput(null, n =>
                                {
                                    n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YEndSize);
                                    n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YEndEnabled);
                                })
                            };
                        }

                        return new[]
                        {
                            SizeInput(null, n =>
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YStartSize);
                                n.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YUseStartSize);
                            })
                        };
                }
            }

            /// <summary>
            /// True only when the view model and its Parameters exist and CenterObjectsOnEnds is
            /// set. During a drag this makes UpdateGripLocation move the drag transform so the
            /// pivot sits where the segment transform puts it.
            /// </summary>
            private bool UseConstraintMode
            {
                get
                {
                    return m_vm != null &&
                           m_vm.Parameters != null &&
                           m_vm.Parameters.CenterObjectsOnEnds;
                }
            }

            /// <summary>
            /// Applies only to end grips. It also needs snapping to kinks, the RepeatPerSegment
            /// kink mode, and a valid target curve. When true, UpdateGripLocation places the grip
            /// with the first segment's end transform, both while dragging and while idle.
            /// </summary>
            private bool UseRepeatFirstSegmentMode
            {
                get
                {
                    if (!m_is_end_grip) return false;
                    if (m_vm == null || m_vm.Parameters == null) return false;
                    if (!m_vm.Parameters.SnapToKinks) return false;
                    if (m_vm.Parameters.ArrayCurveKinkMode != ArrayCurveKinkHandlingMode.RepeatPerSegment) return false;
                    if (m_vm.TargetCurve == null || !m_vm.TargetCurve.IsValid) return false;

                    return true;
                }
            }


            /// <summary>
            /// Returns the raw X, Y and Z sizes for this grip's end, with no clamping. It
            /// dereferences m_vm without a null check.
            /// </summary>
            private void GetXyzSizes(out double x, out double y, out double z)
            {
                if (m_is_end_grip)
                {
                    x = m_vm.XEndSize;
                    y = m_vm.YEndSize;
                    z = m_vm.ZEndSize;
                }
                else
                {
                    x = m_vm.XStartSize;
                    y = m_vm.YStartSize;
                    z = m_vm.ZStartSize;
                }
            }

            /// <summary>
            /// Start grips read through the m_get_size delegate. End grips read the End property
            /// for their axis, and a corner end grip reports YEndSize.
            /// </summary>
            private double GetPrimaryAxisSize()
            {
                if (!m_is_end_grip)
                {
                    return m_get_size();
                }

                switch (m_axis_dir)
                {
                    case AxisDirection.MinusX: return m_vm.XEndSize;
                    case AxisDirection.PlusY: return m_vm.YEndSize;
                    case AxisDirection.MinusZ: return m_vm.ZEndSize;
                    case AxisDirection.PlusZ: return m_vm.ZEndSize;
                    case AxisDirection.Corner: return m_vm.YEndSize;
                    default: return m_get_size();
                }
            }

            /// <summary>
            /// The corner branch comes before the start/end test, so corner start grips write the
            /// properties directly and never call m_set_size. In that branch m_driver_axis_index
            /// selects the axis: 0 means X, 2 means Z, and any other value means Y.
            /// </summary>
            private void SetPrimaryAxisSize(double size)
            {
                if (m_axis_dir == AxisDirection.Corner)
                {
                    if (m_is_end_grip)
                    {
                        if (m_driver_axis_index == 0) { m_vm.XEndSize = size; return; }
                        if (m_driver_axis_index == 2) { m_vm.ZEndSize = size; return; }
                        m_vm.YEndSize = size;
                        return;
                    }
                    else
                    {
                        if (m_driver_axis_index == 0) { m_vm.XStartSize = size; return; }
                        if (m_driver_axis_index == 2) { m_vm.ZStartSize = size; return; }
                        m_vm.YStartSize = size;
                        return;
                    }
                }

                if (!m_is_end_grip)
                {
                    m_set_size(size);
                    return;
                }

                switch (m_axis_dir)
                {
                    case AxisDirection.MinusX: m_vm.XEndSize = size; break;
                    case AxisDirection.PlusY: m_vm.YEndSize = size; break;
                    case AxisDirection.MinusZ: m_vm.ZEndSize = size; break;
                    case AxisDirection.PlusZ: m_vm.ZEndSize = size; break;
                    default: m_set_size(size); break;
                }
            }

            /// <summary>
            /// The first three columns of the transform's rotation/scale part are the images of the
            /// object X, Y and Z axes. Each direction picks one column and negates it for the Minus
            /// cases. An invalid transform is replaced by identity, so MinusX then yields (-1,0,0).
            /// </summary>
            private static rg.Vector3d AxisFromTransform(rg.Transform xf, AxisDirection dir)
            {
                if (!xf.IsValid)
                {
                    xf = rg.Transform.Identity;
                }

                rg.Vector3d v;
                switch (dir)
                {
                    case AxisDirection.MinusX:
                        v = new rg.Vector3d(-xf.M00, -xf.M10, -xf.M20);
                        break;

                    case AxisDirection.MinusZ:
                        v = new rg.Vector3d(-xf.M02, -xf.M12, -xf.M22);
                        break;

                    case AxisDirection.PlusZ:
                        v = new rg.Vector3d(xf.M02, xf.M12, xf.M22);
                        break;

                    case AxisDirection.PlusY:
                        v = new rg.Vector3d(xf.M01, xf.M11, xf.M21);
                        break;

                    default:
                        v = new rg.Vector3d(xf.M01, xf.M11, xf.M21);
                        break;
                }

                // Unitize fails on a zero-length column, for example a zero scale on that axis,
                // and world Y is returned instead.
                if (!v.Unitize())
                {
                    v = rg.Vector3d.YAxis;
                }
                return v;
            }

            /// <summary>
            /// Picks the size component that matches the grip's axis, with the same mapping as
            /// BuildPopupInputs, and falls back to Y for other directions. NaN, infinite or unset
            /// sizes and anything below MinHalfWidth all become MinHalfWidth, so a negative size
            /// also comes back as MinHalfWidth. The clamp applies to the full size before halving,
            /// so the grip sits at least half of MinHalfWidth from the pivot.
            /// </summary>
            private double GetAxisSizeClamped()
            {
                double x, y, z;
                GetXyzSizes(out x, out y, out z);

                double size;
                switch (m_axis_dir)
                {
                    case AxisDirection.MinusX:
                        size = x;
                        break;
                    case AxisDirection.MinusZ:
                    case AxisDirection.PlusZ:
                        size = z;
                        break;
                    case AxisDirection.PlusY:
                        size = y;
                        break;
                    default:
                        size = y;
                        break;
                }

                if (!RhinoMath.IsValidDouble(size))
                {
                    size = MinHalfWidth;
                }

                if (size < MinHalfWidth)
                {
                    size = MinHalfWidth;
                }

                return size;
            }

            public void UpdateGripLocation()
            {
                // Clearing the latch and drag state when idle means the next drag starts
                // unlatched. The Unset-endpoint line is invalid, which disables the snap-line
                // branch at the end of this method until a valid line is assigned.
                if (!m_is_dragging)
                {
                    m_latched_seg = false;
                    m_latched_seg_index = -1;
                    m_latched_seg_transform = rg.Transform.Identity;
                    m_latched_seg_t = double.NaN;

                    m_drag_transform = rg.Transform.Identity;
                    m_drag_axis = rg.Vector3d.Zero;
                    m_drag_axis_line = new rg.Line(rg.Point3d.Unset, rg.Point3d.Unset);
                }

                var transform = rg.Transform.Identity;
                rg.Point3d pivot;

                if (m_is_dragging)
                {
                    // While dragging, the order of precedence is the repeat-first-segment
                    // transform, then constraint mode, then the grip's own transform.
                    if (UseRepeatFirstSegmentMode &&
                        TryGetFirstSegmentEndTransform(out var segEndFirst))
                    {
                        transform = segEndFirst;
                    }
                    else if (UseConstraintMode)
                    {
                        // Keep the drag transform's orientation, but move it so the
                        // pivot lands where the segment transform places it.

                        rg.Transform dragXf = m_latched_seg ? m_latched_seg_transform : m_drag_transform;
                        // A latched segment transform takes priority over the live drag transform.
                        // An invalid one drops to identity so the pivot math below still runs.
                        if (!dragXf.IsValid) dragXf = rg.Transform.Identity;

                        rg.Transform segRotXf = rg.Transform.Identity;

                        if (m_latched_seg && m_latched_seg_index >= 0 &&
                            TryGetTransformByIndex(m_latched_seg_index, out var segXfByIndex))
                        {
                            segRotXf = segXfByIndex;
                        }
                        else
                        {
                            // Fallback to the grip's own transform.
                            segRotXf = m_get_transform();
                        }

                        // When no usable segment transform exists, using dragXf makes the
                        // translation below zero, so the drag transform is used unchanged.
                        if (!segRotXf.IsValid) segRotXf = dragXf;

                        // Example: if dragXf sends the pivot to (10,0,0) and segRotXf sends it to
                        // (12,3,0), the translation is (2,3,0). Applying it after dragXf keeps
                        // dragXf's rotation and lands the pivot at (12,3,0).
                        var anchorFromDrag = m_vm.ObjectPivot;
                        anchorFromDrag.Transform(dragXf);

                        var anchorFromSegRot = m_vm.ObjectPivot;
                        anchorFromSegRot.Transform(segRotXf);

                        transform = rg.Transform.Translation(anchorFromSegRot - anchorFromDrag) * dragXf;
                    }
                    else
                    {
                        transform = m_get_transform();
                    }
                }
                else
                {
                    // When idle, an invalid or identity transform returns before anything is set,
                    // so GripLocation, GripDirection and the constraint keep their previous
                    // values.
                    transform = m_get_transform();

                    // If identity, nothing to show yet.
                    if (!transform.IsValid || transform.IsIdentity)
                    {
                        return;
                    }

                    if (UseRepeatFirstSegmentMode &&
                        TryGetFirstSegmentEndTransform(out var segEndFirstDisplay))
                    {
                        transform = segEndFirstDisplay;
                    }
                }

                // This applies to the dragging branch as well, so an identity result from any
                // source skips placement.
                if (!transform.IsValid || transform.IsIdentity)
                {
                    return;
                }

                pivot = m_vm.ObjectPivot;
                pivot.Transform(transform);

                // Example: with y = 4 and z = 2, off = 2·objY + 1·objZ. The grip sits at the +Y/+Z
                // corner and the draw anchor at the opposite corner. Each half is floored
                // separately at MinHalfWidth, unlike the axis case, which clamps the full size
                // before halving.
                if (m_axis_dir == AxisDirection.Corner)
                {
                    double x, y, z; GetXyzSizes(out x, out y, out z);
                    double halfY = Math.Max(y * 0.5, MinHalfWidth);
                    double halfZ = Math.Max(z * 0.5, MinHalfWidth);

                    // Y = left -> right (+Y objY)
                    // Z = down -> up (+Z objZ)
                    var objY = new rg.Vector3d(transform.M01, transform.M11, transform.M21);
                    if (!objY.Unitize()) objY = rg.Vector3d.YAxis;
                    var objZ = new rg.Vector3d(transform.M02, transform.M12, transform.M22);
                    if (!objZ.Unitize()) objZ = rg.Vector3d.ZAxis;

                    var off = (objY * halfY) + (objZ * halfZ);
                    // The grip direction is the unit diagonal of the offset. If the offset has
                    // zero length it falls back to the object Y axis.
                    var axU = off; if (!axU.Unitize()) axU = objY;

                    // Grip direction follows the corner offset direction.
                    m_width_axis = axU;

                    // Upper-right corner (+Y, +Z)
                    GripLocation = pivot + off;
                    m_draw_anchor = pivot - off;
                }
                else
                {
                    // Example: a size of 6 gives half = 3. The grip sits at pivot + 3·axis and the
                    // anchor at pivot − 3·axis, so the two points span the full size centred on
                    // the pivot.
                    double size = GetAxisSizeClamped();
                    double half = size * 0.5;

                    // Axis side is derived from the actual object orientation.
                    m_width_axis = AxisFromTransform(transform, m_axis_dir);
                    GripLocation = pivot + (m_width_axis * half);
                    m_draw_anchor = pivot - (m_width_axis * half);
                }

                GripDirection = m_width_axis;

                // Keep the snap line while dragging.
                if (m_is_dragging && m_drag_axis_line.IsValid)
                {
                    Constrain(m_drag_axis_line);
                    return;
                }

                // Straight constraint along the width axis otherwise:
                var anchorPt = (m_axis_dir == AxisDirection.Corner) ? pivot : m_draw_anchor;
                // The line runs 10000 units from the anchor in the positive width-axis direction
                // only.
                var constrainLine = new rg.Line(anchorPt, anchorPt + (m_width_axis * 10000.0));
                Constrain(constrainLine);
            }
        }

    }
}
