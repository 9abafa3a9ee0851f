/*
 * Grasshopper preview component that shows the order of a point list by drawing a line with an
 * arrow from each valid point to the next valid one. Each SolveInstance call builds a
 * PointOrderDisplay for one list with its own colour. DrawViewportWires draws all of them,
 * ClippingBox unions their boxes, and BakeGeometry adds the lines to the document with end
 * arrowheads.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.DocObjects;
namespace DimensionComponents
{
    public class Component_PointOrderDisplay : GH_Component
    {
        public Component_PointOrderDisplay() : base("Point Order", "Order", "Displays the order of a list of points", "Display", "Vector") { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Points to display", GH_ParamAccess.list);
            pManager[0].Optional = true;
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager) { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        protected override Bitmap Icon { get { return CurveComponents.Properties.Resources.PointOrderDisplay_24x24; } }
        public override Guid ComponentGuid => new Guid("{0AD9F1AB-2204-45BB-B282-474469E2FA7B}");

        /// <summary>
        /// Holds the segments between consecutive valid points, one arrow per segment, a colour and
        /// the union box of the segments.
        /// </summary>
        class PointOrderDisplay
        {
            private System.Drawing.Color _colour;
            private BoundingBox _clip;

            internal List<Line> _lines = new List<Line>();
            internal List<RotatingArrow> _arrows = new List<RotatingArrow>();

            public PointOrderDisplay(List<GH_Point> points, System.Drawing.Color colour)
            {
                _colour = colour;
                _clip = BoundingBox.Empty;
                // Stops one short of the end because the last point has no successor.
                for (int i = 0; i < points.Count - 1; i++)
                {
                    if (points[i] != null && points[i].IsValid)
                    {
                        // Searches forward for the next valid point and stops at the first one
                        // found. For example, with P0, null, P2 the only segment runs from P0 to
                        // P2.
                        for (int j = i + 1; j < points.Count; j++)
                        {
                            if (points[j] != null && points[j].IsValid)
                            {
                                Line line = new Line(points[i].Value, points[j].Value);
                                // The arrow gets the segment reversed, a size of a quarter of the
                                // segment length, and a flag that is true when invalid points lie
                                // between the two ends.
                                RotatingArrow arrow = new RotatingArrow(new Line(line.To, line.From), line.Length * 0.25, j > i + 1);
                                _lines.Add(line);
                                _arrows.Add(arrow);
                                _clip.Union(line.BoundingBox);
                                break;
                            }
                        }
                    }
                }
            }

            public System.Drawing.Color Colour => _colour;

            public BoundingBox BoundingBox => _clip;

            internal void Draw(DisplayPipeline pipeline, RhinoViewport viewport, System.Drawing.Color col)
            {
                if (_lines == null)
                {
                    return;
                }

                for (int i = 0; i < _lines.Count; i++)
                {
                    pipeline.DrawLine(_lines[i], col, 1);

                    // The factor is pixels per model unit at the segment's end, so 20 / factor is
                    // the model length spanning 20 pixels there.
                    viewport.GetWorldToScreenScale(_lines[i].To, out double wtsFactor);
                    double s = 20.0 / wtsFactor;

                    double maxSize = _lines[i].Length * 0.25;
                    // Arrow size is that 20-pixel length capped at a quarter of the segment. For
                    // example, with 2 pixels per unit and a segment 8 long, 10 is capped to 2.
                    _arrows[i].Draw(pipeline, viewport, col, Math.Min(s, maxSize));
                }
            }
        }

        System.Random _random;
        List<PointOrderDisplay> _displayLists;
        BoundingBox _clippingBox = BoundingBox.Empty;

        public override void ClearData()
        {
            base.ClearData();
            if (_displayLists != null)
            {
                _displayLists.Clear();
            }
            _clippingBox = BoundingBox.Empty;
        }

        protected override void BeforeSolveInstance()
        {
            _displayLists = new List<PointOrderDisplay>();
            // The fixed seed 5 makes each list's colour repeat across solutions.
            _random = new Random(5);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            List<GH_Point> points = new List<GH_Point>();

            if (!DA.GetDataList(0, points))
            {
                Params.Input[0].AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter P failed to collect data");
                return;
            }

            // An empty list gets a warning and adds no display. A list with fewer than two valid
            // points still adds a display, but with no segments.
            if (points.Count == 0)
            {
                Params.Input[0].AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter P failed to collect data");
                return;
            }

            // Channels below 180 keep colours away from white.
            System.Drawing.Color c = System.Drawing.Color.FromArgb(_random.Next(180), _random.Next(180), _random.Next(180));
            PointOrderDisplay pod = new PointOrderDisplay(points, c);
            _displayLists.Add(pod);
        }

        public override bool IsPreviewCapable => true;

        public override BoundingBox ClippingBox
        {
            get
            {
                // Once valid, the cached box is reused until ClearData resets it to empty.
                if (_clippingBox.IsValid)
                {
                    return _clippingBox;
                }

                if (_displayLists != null)
                {
                    foreach (PointOrderDisplay d in _displayLists)
                    {
                        _clippingBox.Union(d.BoundingBox);
                    }
                }

                return _clippingBox;
            }
        }

        public override void DrawViewportWires(IGH_PreviewArgs args)
        {
            if (Locked)
            {
                return;
            }
            if (_displayLists == null)
            {
                return;
            }
            // When the component is selected, every list draws in the selection colour; otherwise
            // each keeps its own.
            if (Attributes.Selected)
            {
                foreach (PointOrderDisplay d in _displayLists)
                {
                    d.Draw(args.Display, args.Viewport, args.WireColour_Selected);
                }
            }
            else
            {
                foreach (PointOrderDisplay d in _displayLists)
                {
                    d.Draw(args.Display, args.Viewport, d.Colour);
                }
            }
        }

        public override void BakeGeometry(RhinoDoc doc, ObjectAttributes att, List<Guid> obj_ids)
        {
            base.BakeGeometry(doc, att, obj_ids);
            if (att == null)
            {
                att = doc.CreateDefaultAttributes();
            }
            // Exceptions during baking are discarded, so any ids added before a failure stay in
            // obj_ids.
            try
            {
                if (_displayLists != null)
                {
                    foreach (PointOrderDisplay po in _displayLists)
                    {
                        if (po != null)
                        {
                            ObjectAttributes atts = att.Duplicate();
                            atts.ColorSource = ObjectColorSource.ColorFromObject;
                            atts.ObjectColor = po.Colour;
                            // Baked lines carry an end arrowhead in place of the preview arrows,
                            // which are not baked themselves.
                            atts.ObjectDecoration = ObjectDecoration.EndArrowhead;

                            for (int i = 0; i < po._lines.Count; i++)
                            {
                                Guid guid = doc.Objects.AddLine(po._lines[i], atts);
                                obj_ids.Add(guid);
                            }
                        }
                    }
                }
            }
            catch
            {
            }
        }
    }
}
