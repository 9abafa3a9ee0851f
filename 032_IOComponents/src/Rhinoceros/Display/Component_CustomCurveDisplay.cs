/*
 * Draws input curves in Rhino viewports with a per-curve colour and an optional model linetype,
 * and bakes them with matching attributes. BeforeSolveInstance captures the Rhino document and
 * empties the curve list and cached bounds. SolveInstance then appends one (curve, linetype, pen)
 * entry per item, and AfterSolveInstance releases the document. ClippingBox, DrawViewportWires and
 * BakeGeometry all read that shared list.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace IOComponents.Rhinoceros.Display
{
    [Guid("eeb8f5d3-2c5e-46bd-a368-10f0f9576fe9")]
    public class Component_CustomCurveDisplay : GH_Component
    {
        public Component_CustomCurveDisplay()
          : base("Custom Curve Preview", "Curve Preview", "Custom Curve Preview", "Display", "Preview") {}

        public override Guid ComponentGuid => GetType().GUID;
        public override GH_Exposure Exposure => GH_Exposure.primary;
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("CustomCurveDisplay");

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curves to draw", GH_ParamAccess.item);
            pManager[pManager.AddParameter(new Param_ModelLinetype(),
            "Linetype", "L", "The Rhino model linetype used to draw the curves", GH_ParamAccess.item)].Optional = true;
            pManager.AddColourParameter("Colour", "C", "The colour used to draw the curves", GH_ParamAccess.item, System.Drawing.Color.Black);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager) {}

        /// <summary>
        /// The Rhino document of the owning Grasshopper document, set only while a solution runs so
        /// SolveInstance can turn linetypes into pens; null otherwise.
        /// </summary>
        private Rhino.RhinoDoc RhinoDocument = null;

        protected override void BeforeSolveInstance()
        {
            base.BeforeSolveInstance();
            RhinoDocument = OnPingDocument()?.RhinoDocument;
            // Clearing the list and the cached box here keeps curves from the previous solution
            // out of drawing, baking and bounds.
            _DisplayCurves.Clear();
            _ClippingBox = null;
        }

        private readonly List<(GH_Curve, ModelLinetype, DisplayPen)> _DisplayCurves = new List<(GH_Curve, ModelLinetype, DisplayPen)>();

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            GH_Curve crv = null;
            if (!DA.GetData(0, ref crv))
                return;
            ModelLinetype ltype = null;
            if (!DA.GetData(1, ref ltype))
                ltype = null;
            var display_colour = System.Drawing.Color.Empty;
            if (!DA.GetData(2, ref display_colour))
                return;
            // The linetype becomes a pen using the document captured in BeforeSolveInstance, or a
            // default DisplayPen is used when there is no linetype; either way the input colour
            // replaces the pen colour.
            var display_pen = ltype?.ToDisplayPen(RhinoDocument) ?? new DisplayPen();
            display_pen.Color = display_colour;
            _DisplayCurves.Add((crv, ltype, display_pen));
        }

        protected override void AfterSolveInstance()
        {
            RhinoDocument = null;
            base.AfterSolveInstance();
        }

        private BoundingBox? _ClippingBox = null;

        public override BoundingBox ClippingBox
        {
            get
            {
                // The bounds are computed on first request and cached until the next
                // BeforeSolveInstance; with no curves the result stays BoundingBox.Empty.
                if (!_ClippingBox.HasValue)
                {
                    var bbox = BoundingBox.Empty;
                    foreach (var (crv, _, _) in _DisplayCurves)
                        bbox.Union(crv.ClippingBox);
                    _ClippingBox = bbox;
                }
                return _ClippingBox.Value;
            }
        }

        public override void DrawViewportWires(IGH_PreviewArgs args)
        {
            foreach (var (crv, _, pen) in _DisplayCurves)
                if ((crv?.Value) is not null &&
                    pen is not null)
                {
                    // The stored pen is recoloured to the selection colour for this one draw and
                    // then restored, so the colour later used for baking is unchanged.
                    if (Attributes.Selected)
                    {
                        // Swap the colour.
                        var original_colour = pen.Color;
                        pen.Color = args.WireColour_Selected;
                        args.Display.DrawCurve(crv.Value, pen);
                        pen.Color = original_colour;
                    }
                    else
                        args.Display.DrawCurve(crv.Value, pen);
                }
        }

        public override void BakeGeometry(Rhino.RhinoDoc doc, ObjectAttributes att, List<System.Guid> obj_ids)
        {
            foreach (var (crv, ltype, pen) in _DisplayCurves)
            {
                if (crv.Value is null)
                    continue;
                // Each curve works on a duplicate of the incoming attributes, or on document
                // defaults when none are given, so the caller's attributes object is not modified.
                att = att?.Duplicate() ?? doc.CreateDefaultAttributes();
                att.ColorSource = ObjectColorSource.ColorFromObject;
                att.ObjectColor = pen.Color;
                if (ltype is not null)
                {
                    att.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject;
                    att.SetCustomLinetype(ltype.ToLinetype());
                }
                else
                    att.LinetypeSource = ObjectLinetypeSource.LinetypeFromLayer;

                var id = System.Guid.Empty;
                // Baking goes through a new GH_Curve wrapper; an id still equal to Guid.Empty
                // means nothing was added, so it is not reported.
                new GH_Curve(crv).BakeGeometry(doc, att, ref id);
                if (id != System.Guid.Empty)
                    obj_ids.Add(id);
            }
        }
    }
}
