/*
 * Grasshopper preview component that labels each point of an input list with its list index, drawn
 * in the viewport and bakeable as text dots. Each SolveInstance call turns one list into a
 * PointListDisplay and adds it to a list that BeforeSolveInstance recreates. DrawViewportWires
 * draws every stored list, ClippingBox gives the union of their boxes, and BakeGeometry writes
 * text dots from the same data. The size input selects screen-space labels (zero or less) or
 * world-space 3D text (positive).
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
using System.Drawing.Drawing2D;

namespace DimensionComponents
{
    public class Component_PointListDisplay : GH_Component
    {
        public Component_PointListDisplay() : base("Point List", "Points", "Displays details about lists of points", "Display", "Vector") { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Points to display", GH_ParamAccess.list);
            // Size is optional; when missing it stays 0, which selects fixed-size screen text.
            pManager.AddNumberParameter("Size", "S", "Optional text size (in Rhino units)", GH_ParamAccess.item);

            pManager.HideParameter(0);
            pManager[0].Optional = true;
            pManager[1].Optional = true;
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager) { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        protected override Bitmap Icon { get { return CurveComponents.Properties.Resources.PointListDisplay_24x24; } }
        public override Guid ComponentGuid => new Guid("{CC14DAA5-911A-4FCC-8B3B-1149BF7F2EEB}");

        /// <summary>
        /// Holds one list's labels: the valid points, their original indices, the text size, a
        /// colour and the union box of the points.
        /// </summary>
        class PointListDisplay
        {
            private List<Point3d> _point = new List<Point3d>();
            private List<int> _index = new List<int>();
            private double _size;
            private System.Drawing.Color _colour;
            private BoundingBox _clip;
            /// <summary>
            /// Text size the diagonal cache was built for; it starts at 0.
            /// </summary>
            private double _diagonalCacheSize = 0;
            /// <summary>
            /// Width and height of each label's text at the cached size, kept parallel to _index.
            /// </summary>
            private List<Vector2d> _diagonalCache = new List<Vector2d>();

            /// <summary>
            /// Null or invalid entries are skipped, but the remaining points keep their original
            /// position plus i0 as their label. For example, a list whose second entry is invalid
            /// labels its points 0, 2, 3.
            /// </summary>
            public PointListDisplay(List<GH_Point> points, int i0, double size, System.Drawing.Color colour)
            {
                _size = size;
                _colour = colour;
                _clip = BoundingBox.Empty;
                for (int i = 0; i < points.Count; i++)
                {
                    if (points[i] != null && points[i].IsValid)
                    {
                        _point.Add(points[i].Value);
                        _index.Add(i + i0);
                        _clip.Union(points[i].Value);
                    }
                }
            }

            public System.Drawing.Color Colour => _colour;

            public BoundingBox BoundingBox => _clip;

            public int PointCount => _point.Count;

            public Point3d PointAt(int i) => _point[i];

            public int IndexAt(int i) => _index[i];

            internal void Draw(DisplayPipeline pipeline, RhinoViewport viewport, System.Drawing.Color col)
            {
                // Sizes of zero or less draw 12-pixel screen text; positive sizes draw 3D text in
                // model units.
                if (_size <= 0.0)
                {
                    DrawText2dMode(pipeline, viewport, col);
                }
                else
                {
                    DrawText3dMode(pipeline, viewport, col);
                }
            }

            private void DrawText2dMode(DisplayPipeline pipeline, RhinoViewport viewport, System.Drawing.Color col)
            {
                for (int i = 0; i <= _point.Count - 1; i++)
                {
                    // The true argument centers the text on the point.
                    pipeline.Draw2dText(_index[i].ToString(), col, _point[i], true, 12);
                }
            }

            private void UpdateDiagonalCache()
            {
                // Rebuilds when the size differs from the cached one or the label count no longer
                // matches; otherwise the stored diagonals are reused.
                if (_diagonalCacheSize != _size || _diagonalCache.Count != _index.Count)
                {
                    _diagonalCache = new List<Vector2d>(_index.Count);
                    _diagonalCacheSize = _size;

                    Text3d text = new Text3d(".", Plane.WorldXY, _size)
                    {
                        TextPlane = Plane.WorldXY
                    };

                    for (int i = 0; i < _index.Count; i++)
                    {
                        text.TextPlane = Plane.WorldXY;
                        text.Text = _index[i].ToString();
                        // Measured on the world XY plane, so the diagonal's X and Y are the text's
                        // width and height in model units.
                        BoundingBox box = text.BoundingBox;
                        var diag = box.Diagonal;
                        _diagonalCache.Add(new Vector2d(diag.X, diag.Y));
                    }
                }
            }

            private void DrawText3dMode(DisplayPipeline pipeline, RhinoViewport viewport, System.Drawing.Color col)
            {
                // The near frustum plane orients the text to face the camera; without it nothing
                // is drawn.
                if (!viewport.GetFrustumNearPlane(out Plane frustumNearPlane))
                {
                    return;
                }

                // Cache diagonals from text size to avoid costly text bbox diagonal
                // calculations for each frame. The cache is updated only if text size
                // has changed.
                Text3d text = new Text3d(".", Plane.WorldXY, _size)
                {
                    TextPlane = Plane.WorldXY
                };
                UpdateDiagonalCache();

                for (int i = 0; i < _point.Count; i++)
                {
                    text.TextPlane = Plane.WorldXY;
                    text.Text = _index[i].ToString();
                    Plane textPlane = frustumNearPlane;
                    textPlane.Origin = _point[i];

                    var diag = _diagonalCache[i];

                    // Shifts by half the text width and height within the camera-facing plane so
                    // the label centers on the point. For example, a label 2 by 1 units starts at
                    // (−1, −0.5) from it.
                    textPlane.Origin = textPlane.PointAt(-0.5 * diag.X, -0.5 * diag.Y);
                    text.TextPlane = textPlane;

                    pipeline.Draw3dText(text, col);
                }
            }


        }

        /// <summary>
        /// Recreated before each solution with a fixed seed.
        /// </summary>
        System.Random _random;
        List<PointListDisplay> _displayLists;
        /// <summary>
        /// Union of all list boxes, built lazily by ClippingBox and reset to empty by ClearData.
        /// </summary>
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
            _displayLists = new List<PointListDisplay>();
            // The fixed seed 5 makes the sequence of list colours repeat from one solution to the
            // next.
            _random = new Random(5);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            List<GH_Point> points = new List<GH_Point>();
            double size = 0.0;

            if (!DA.GetDataList(0, points))
            {
                Params.Input[0].AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter P failed to collect data");
                return;
            }

            // The return value is ignored, so a missing size leaves 0.
            DA.GetData(1, ref size);

            if (size < 0.0)
            {
                size = 0.0;
            }

            if (points.Count == 0)
            {
                Params.Input[0].AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter P failed to collect data");
                return;
            }

            // Each channel is below 180, which keeps label colours away from white.
            System.Drawing.Color c = System.Drawing.Color.FromArgb(_random.Next(180), _random.Next(180), _random.Next(180));
            // An index offset of 0 makes labels the positions within this list.
            PointListDisplay pld = new PointListDisplay(points, 0, size, c);
            _displayLists.Add(pld);
        }

        public override bool IsPreviewCapable => true;

        public override BoundingBox ClippingBox
        {
            get
            {
                // Once valid, the cached box is returned without recomputing until ClearData
                // empties it.
                if (_clippingBox.IsValid)
                {
                    return _clippingBox;
                }

                if (_displayLists != null)
                {
                    foreach (PointListDisplay d in _displayLists)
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
            // each list keeps its own colour.
            if (Attributes.Selected)
            {
                foreach (PointListDisplay d in _displayLists)
                {
                    d.Draw(args.Display, args.Viewport, args.WireColour_Selected);
                }
            }
            else
            {
                foreach (PointListDisplay d in _displayLists)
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
                // Without given attributes, the document defaults are used.
                att = doc.CreateDefaultAttributes();
            }
            // Exceptions during baking are discarded, so any ids added before a failure stay in
            // obj_ids.
            try
            {
                if (_displayLists != null)
                {
                    foreach (PointListDisplay pl in _displayLists)
                    {
                        if (pl != null)
                        {
                            // Each list gets its own copy of the attributes so its colour does not
                            // carry over to the others.
                            ObjectAttributes atts = att.Duplicate();
                            atts.ColorSource = ObjectColorSource.ColorFromObject;
                            atts.ObjectColor = pl.Colour;

                            for (int i = 0; i < pl.PointCount; i++)
                            {
                                int index = pl.IndexAt(i);
                                Point3d point = pl.PointAt(i);
                                // One text dot per point, showing the same index as the preview.
                                Guid guid = doc.Objects.AddTextDot(index.ToString(), point, atts);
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
