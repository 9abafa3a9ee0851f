/*
 * Raises a drag event while the user moves the mouse over a point pick that is held to a NURBS
 * curve, passing the cursor point and its curve parameter. Call SetConstrainCurve before picking
 * so Target and the constraint refer to the same curve.
 */
using System;

using Rhino.Geometry;
using Rhino.Display;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Eto.Forms;
using Eto.Drawing;
using Eto.Serialization;

namespace Commands.UI
{
    public class DragMatchPointGetPoint : GetPoint
    {
        public NurbsCurve Target
        {
            get;
            set;
        }

        public void SetConstrainCurve(NurbsCurve target)
        {
            this.Target = target;
            this.Constrain(target, false);
        }

        public event EventHandler<DragPointEventArgs> OnPointDrag;

        protected override void OnMouseMove(GetPointMouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (Point3d.Unset != e.Point)
            {
                double param;
                // PointOnCurve reports the curve the current point lies on and its parameter
                // there, or null, so the event fires only while the point sits on a curve.
                var curve = PointOnCurve(out param);
                if (null != curve)
                {
                    if (null != OnPointDrag)
                        OnPointDrag(this, new DragPointEventArgs(this, e.Point, param));
                }
            }
        }
    }
}
