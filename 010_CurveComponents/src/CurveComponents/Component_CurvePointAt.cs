/*
 * A floating Grasshopper parameter that outputs, for each incoming curve, the point at a fixed
 * fraction of its arc length. Collection reads every source, converts each item to a curve,
 * evaluates it at Parameter, and stores the point in the output tree and in _points/_curves, which
 * feed the viewport preview and the gumball attributes. Parameter is set from the context menu, by
 * gumball drags, or from saved state and files. Gumballs are hidden before collection and shown
 * after, so they follow the fresh curves.
 */
namespace CurveComponents
{
    using CurveComponents.Properties;
    using GH_IO.Serialization;
    using Grasshopper;
    using Grasshopper.GUI;
    using Grasshopper.GUI.Canvas;
    using Grasshopper.Kernel;
    using Grasshopper.Kernel.Attributes;
    using Grasshopper.Kernel.Data;
    using Grasshopper.Kernel.Types;
    using Rhino.Display;
    using Rhino.Geometry;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Windows.Forms;

    public class Component_CurvePointAt : GH_Param<GH_Point>, IGH_StateAwareObject, IGH_PreviewObject
    {
        /// <summary>
        /// Fraction of arc length, 0 at the start and 1 at the end; saved by Write and SaveState.
        /// </summary>
        private double _parameter = 0.5;
        /// <summary>
        /// Internal so the gumball attributes can read it; each entry lines up with the point at
        /// the same index in _points.
        /// </summary>
        internal readonly List<Curve> _curves = new List<Curve>();
        private readonly List<Point3d> _points = new List<Point3d>();

        public BoundingBox ClippingBox { get; private set; } = BoundingBox.Empty;

        public Component_CurvePointAt()
          : base(new GH_InstanceDescription("Point On Curve", "CurvePoint", "Evaluates a curve at a specific location", "Curve", "Analysis"))
        {
        }

        public override void CreateAttributes()
        {
            // These attributes add the draggable gumballs.
            m_attributes = new Attributes_CurvePointAt_Gumball(this);
        }

        public double Parameter
        {
            get { return _parameter; }
            // The setter does not re-solve; callers must expire the solution themselves.
            set { _parameter = value; }
        }

        public override GH_Exposure Exposure => GH_Exposure.tertiary;
        public override bool IconCapableUI => false;
        protected override Bitmap Icon => Resources.CurvePointAt_24x24;
        public override Guid ComponentGuid => new Guid("{7F6A9D34-0470-4bb7-AADD-07496BCBE572}");

        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            Menu_AppendWireDisplay(menu);
            Menu_AppendDisconnectWires(menu);
            Menu_AppendSeparator(menu);
            // Each entry sets Parameter to a fixed fraction and re-solves; "1/3" sets 1.0/3.0.
            Menu_AppendItem(menu, "0.0  (start)", Menu_00Clicked, true, false);
            Menu_AppendItem(menu, "1/4  (quarter)", Menu_025Clicked, true, false);
            Menu_AppendItem(menu, "1/3  (third)", Menu_13Clicked, true, false);
            Menu_AppendItem(menu, "1/2  (mid)", Menu_05Clicked, true, false);
            Menu_AppendItem(menu, "2/3  (two thirds)", Menu_23Clicked, true, false);
            Menu_AppendItem(menu, "3/4  (three quarters)", Menu_075Clicked, true, false);
            Menu_AppendItem(menu, "1.0  (end)", Menu_10Clicked, true, false);
        }

        private void Menu_00Clicked(object sender, EventArgs e) { Parameter = 0.0; ExpireSolution(true); }
        private void Menu_025Clicked(object sender, EventArgs e) { Parameter = 0.25; ExpireSolution(true); }
        private void Menu_13Clicked(object sender, EventArgs e) { Parameter = 1.0 / 3.0; ExpireSolution(true); }
        private void Menu_05Clicked(object sender, EventArgs e) { Parameter = 0.5; ExpireSolution(true); }
        private void Menu_23Clicked(object sender, EventArgs e) { Parameter = 2.0 / 3.0; ExpireSolution(true); }
        private void Menu_075Clicked(object sender, EventArgs e) { Parameter = 0.75; ExpireSolution(true); }
        private void Menu_10Clicked(object sender, EventArgs e) { Parameter = 1.0; ExpireSolution(true); }

        public override GH_ParamKind Kind => GH_ParamKind.floating;

        protected override void CollectVolatileData_FromSources()
        {
            ClippingBox = BoundingBox.Empty; // Reset clipping box

            _curves.Clear();
            _points.Clear();
            m_data.Clear();

            if ( Attributes is Attributes_CurvePointAt_Gumball attrib )
            {
                attrib.HideAllGumballs();
            }

            if ( SourceCount == 0 ) { return; }

            foreach ( IGH_Param s in Sources )
            {
                // Each source collects first so its VolatileData is ready to read.
                s.CollectData();

                // Sources that did not reach the collected or computed phase add nothing.
                if ( s.Phase != GH_SolutionPhase.Collected && s.Phase != GH_SolutionPhase.Computed ) { continue; }

                BoundingBox localClippingBox = BoundingBox.Empty;

                for ( int i = 0; i < s.VolatileData.PathCount; i++ )
                {
                    GH_Path path = s.VolatileData.Paths[i];

                    System.Collections.IList list = s.VolatileData.get_Branch(i);
                    // An empty input branch stays as an empty output branch, keeping the tree
                    // structure.
                    if ( list.Count == 0 ) { m_data.EnsurePath(path); continue; }

                    foreach ( IGH_Goo value in list )
                    {
                        // Null items stay as nulls, but items that fail conversion or evaluation
                        // are dropped, so an output branch can be shorter than its input branch.
                        if ( value == null ) { m_data.Append(null, path); continue; }

                        Curve curve = null;
                        // Grasshopper's secondary conversion is tried first, then the item's own
                        // CastTo.
                        if ( !GH_Convert.ToCurve(value, ref curve, GH_Conversion.Secondary) && !value.CastTo(out curve) )
                        {
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Data conversion failed from {value.TypeName} to curve");
                            continue;
                        }

                        // Maps the length fraction to a curve parameter; 0.5 gives the parameter
                        // at half the arc length.
                        if ( !curve.NormalizedLengthParameter(_parameter, out double d) )
                        {
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve could not be evaluated");
                            continue;
                        }

                        Point3d pt = curve.PointAt(d);
                        m_data.Append(new GH_Point(pt), path);
                        _points.Add(pt);
                        _curves.Add(curve);
                        localClippingBox.Union(pt);
                    }
                }

                ClippingBox = localClippingBox; // Update clipping box.
            }

            m_data.TrimExcess();
            _points.TrimExcess();
            _curves.TrimExcess();

            if ( Attributes is Attributes_CurvePointAt_Gumball attrib2 )
            {
                // Shown after collection so the gumballs use the curves just gathered.
                attrib2.ShowAllGumballs();
            }
        }

        public void LoadState(string state)
        {
            try
            {
                // Parsed with the invariant culture to match SaveState; on failure a warning is
                // added and Parameter keeps its old value, but the solution still expires.
                if ( double.TryParse(state, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double p) ) { _parameter = p; }
                else { throw new Exception("Cannot parse number: " + state); }
            }
            catch ( Exception e )
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "State failed to deserialize: " + e.Message);
            }

            ExpireSolution(false);
        }

        public string SaveState()
        {
            // The "R" round-trip format lets LoadState restore exactly the same double.
            return _parameter.ToString("R", System.Globalization.CultureInfo.InvariantCulture);
        }

        public void DrawViewportMeshes(IGH_PreviewArgs args) { }

        public void DrawViewportWires(IGH_PreviewArgs args)
        {
            // Locked components draw no preview points.
            if ( Locked ) { return; }
            if ( _points.Count == 0 ) { return; }

            Rhino.Display.PointStyle ps = CentralSettings.PreviewPointStyle;
            int pr = CentralSettings.PreviewPointRadius;
            if ( Attributes.Selected )
            {
                args.Display.DrawPoints(_points, ps, pr, args.WireColour_Selected);
            }
            else
            {
                args.Display.DrawPoints(_points, ps, pr, args.WireColour);
            }
        }

        public bool Hidden { get; set; }
        public bool IsPreviewCapable => true;

        public override bool Write(GH_IO.Serialization.GH_IWriter writer)
        {
            writer.SetDouble("parameter", _parameter);
            return base.Write(writer);
        }

        public override bool Read(GH_IO.Serialization.GH_IReader reader)
        {
            // Read before the base data, in the same order Write stores it.
            _parameter = reader.GetDouble("parameter");
            return base.Read(reader);
        }
    }
}
