using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Hidden style keeps this test command out of command lists and autocomplete; it still runs
    /// when typed by name.
    /// </summary>
    [CommandStyle(Style.Hidden)]
    public class CustomBboxCommand : Command
    {
        public override string EnglishName
        {
            get { return "TestBboxOverride"; }
        }
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Input:
            // select a curve
            var rc = Rhino.Input.RhinoGet.GetOneObject("Select curve", false, ObjectType.Curve, out ObjRef objref);
            if (rc != Result.Success)
            {
                return rc;
            }
            var curve = objref.Curve();

            // Test code:
            var myCurve = new MyCurveObject(curve);
            doc.Objects.AddRhinoObject(myCurve);
            doc.Views.Redraw();
            return rc;
        }
    }

    // Define your custom curve by deriving from Rhino.DocObjects.CustomCurveObject
    public class MyCurveObject : Rhino.DocObjects.Custom.CustomCurveObject
    {
        public MyCurveObject(Rhino.Geometry.Curve c) : base(c)
        {
            // Do nothing.
        }

        public MyCurveObject()
        {
            // Do nothing.
        }

        /// <summary>
        /// Grows the base box by 10% of its own size on each side along each axis, so a box 10 wide
        /// in X becomes 12 wide, with 1 added at each end.
        /// </summary>
        protected override BoundingBox GetBoundingBox(Rhino.Display.RhinoViewport viewport)
        {
            // Call the base class method to calculate the BBox:
            BoundingBox myBbox = base.GetBoundingBox(viewport);

            Rhino.Geometry.Point3d vMin = myBbox.Min;
            Rhino.Geometry.Point3d vMax = myBbox.Max;
            // Make the bounding box a little bigger to demonstrate that the overridden method gets called:
            double dX = vMax.X - vMin.X;
            double dY = vMax.Y - vMin.Y;
            double dZ = vMax.Z - vMin.Z;

            // A flat curve has zero extent on some axis, so that axis gets no padding.
            double factor = 0.1;

            double tX = dX * factor;
            double tY = dY * factor;
            double tZ = dZ * factor;

            var pointAMin = new Point3d(vMin.X - tX, vMin.Y - tY, vMin.Z - tZ);
            var pointBMax = new Point3d(vMax.X + tX, vMax.Y + tY, vMax.Z + tZ);

            return new BoundingBox(pointAMin, pointBMax);
        }

        /// <summary>
        /// Reports the enlarged box rather than the curve's exact extents, so zoom-extents and
        /// similar queries see the padded box.
        /// </summary>
        protected override bool GetTightBoundingBox(ref BoundingBox tightBox, bool bGrowBox, Rhino.Geometry.Transform xform)
        {
            // If clearing the tight bounding box... clear it.
            if (!bGrowBox)
                tightBox = BoundingBox.Empty;

            // While we are allowing OnGetTightBoundingBox to add to a currently
            // valid tight bounding box we do not currently have use of that
            // capability and it may add a restriction for snapping, etc anyway.
            if (bGrowBox && !tightBox.IsValid)
                bGrowBox = false;


            var pNurbsCurve = Geometry.Duplicate() as Rhino.Geometry.Curve;

            if (pNurbsCurve == null)
            {
                // "Something went wrong and the geometry in 'Geometry' is not what was expected!
                return false;
            }

            // Passing null gives the box without any view-dependent input; the red outline in
            // OnDraw uses the same box.
            var myBoundingBox = this.GetBoundingBox(null);

            if (!xform.IsIdentity)
            {
                myBoundingBox.Transform(xform);
            }

            // Union keeps whatever the caller already had in tightBox when growing, and on a fresh
            // empty box gives the new box itself.
            tightBox.Union(myBoundingBox);

            return true;
        }

        protected override void OnDraw(Rhino.Display.DrawEventArgs e)
        {
            var bbox = this.GetBoundingBox(null);
            if (bbox.IsValid)
            {
                // Drawn before the base curve, so the curve appears on top of the outline.
                e.Display.DrawBox(bbox, System.Drawing.Color.Red, 2);
            }

            base.OnDraw(e);
        }
    }

}
