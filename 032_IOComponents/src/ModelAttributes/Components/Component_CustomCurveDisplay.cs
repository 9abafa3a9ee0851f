/*
 * Collects one curve per solve together with a pen built from its Rhino linetype and colour, then
 * draws the stored curves in Rhino viewports and can bake them as document objects. SolveInstance
 * appends entries to a shared list, and DrawViewportWires, ClippingBox and BakeGeometry all read
 * that list. ClearData empties the list and drops the cached clipping box so a new solution starts
 * fresh.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes.Components
{
  [Guid("eeb8f5d3-2c5e-46bd-a368-10f0f9576fe9")]
  public class Component_CustomCurveDisplay : GH_Component
  {
    /// <summary>
    /// Null means the box has not been computed since the last ClearData.
    /// </summary>
    private BoundingBox? _ClippingBox;
    /// <summary>
    /// Gains one entry per solve that got all three inputs, in solve order.
    /// </summary>
    private readonly List<(Curve curve, DisplayPen pen, Linetype lineType)> _DisplayCurves = new List<(Curve, DisplayPen, Linetype)>();

    public Component_CustomCurveDisplay()
      : base("Custom Curve Preview", "Curve Preview", "Custom Curve Preview", "Display", "Preview")
    {
    }

    public override Guid ComponentGuid => GetType().GUID;

    public override GH_Exposure Exposure => GH_Exposure.primary;

    protected override Bitmap Icon => UIUtility.LoadSVG("CustomCurveDisplay");

    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Curves to draw", GH_ParamAccess.item);
      pManager.AddParameter(new Param_ModelLinetype(), "Linetype", "L", "The Rhino model linetype used to draw the curves", GH_ParamAccess.item);
      pManager.AddColourParameter("Colour", "C", "The colour used to draw the curves", GH_ParamAccess.item, Color.Black);
    }

    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
    }

    public override void ClearData()
    {
      base.ClearData();
      this._DisplayCurves.Clear();
      this._ClippingBox = new BoundingBox?();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Curve dataItem1 = (Curve) null;
      if (!DA.GetData<Curve>(0, ref dataItem1))
        return;
      GH_ModelLinetype dataItem2 = (GH_ModelLinetype) null;
      if (!DA.GetData<GH_ModelLinetype>(1, ref dataItem2))
        return;
      Color dataItem3 = Color.Empty;
      if (!DA.GetData<Color>(2, ref dataItem3))
        return;
      // Falls back to a linetype built from a pattern string when the input is null or yields no
      // linetype.
      Linetype linetype = dataItem2?.ToLinetype((Linetype) null) ?? Linetype.CreateFromPatternString("1", true);
      DisplayPen pen = DisplayPen.FromLinetype(linetype, dataItem3, 1.0);
      this._DisplayCurves.Add((dataItem1, pen, linetype));
    }

    public override BoundingBox ClippingBox
    {
      get
      {
        // Computed lazily by unioning every stored curve's box, then cached until ClearData resets
        // it.
        if (!this._ClippingBox.HasValue)
        {
          BoundingBox empty = BoundingBox.Empty;
          foreach ((Curve curve, DisplayPen pen, Linetype lineType) in this._DisplayCurves)
            empty.Union(curve.GetBoundingBox(false));
          this._ClippingBox = new BoundingBox?(empty);
        }
        return this._ClippingBox.Value;
      }
    }

    public override void DrawViewportWires(IGH_PreviewArgs args)
    {
      double multiplier = 1.0;
      switch (args.Viewport.ViewportType)
      {
        case ViewportType.Standard:
          multiplier = args.Viewport.ParentView.Document.Linetypes.LinetypeScale;
          break;
        case ViewportType.Detail:
          DetailViewObject objectById = args.Viewport.ParentView.Document.Objects.Find(args.Viewport.Id) as DetailViewObject;
          // Inverts the detail's page-to-model ratio; a ratio of 0.5 gives a multiplier of 2. If
          // no detail object is found, the multiplier stays 1.
          multiplier = 1.0 / (objectById?.DetailGeometry.PageToModelRatio ?? 1.0);
          break;
      }
      foreach ((Curve curve, DisplayPen pen, Linetype lineType) in this._DisplayCurves)
        args.Display.DrawCurve(curve, multiplier != 1.0 ? DisplayPen.FromLinetype(lineType, pen.Color, multiplier) : pen);
    }

    public override void BakeGeometry(RhinoDoc doc, ObjectAttributes att, List<Guid> obj_ids)
    {
      // Without these sources, the colour and linetype set per curve below would not be used by
      // the baked objects.
      att.ColorSource = ObjectColorSource.ColorFromObject;
      att.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject;
      foreach ((Curve curve, DisplayPen pen, Linetype lineType) in this._DisplayCurves)
      {
        // The same attributes object is reused, so each curve overwrites the previous curve's
        // colour and linetype before baking.
        att.ObjectColor = pen.Color;
        att.SetCustomLinetype(lineType);
        Guid rc = Guid.Empty;
        new GH_Curve(curve).BakeGeometry(doc, att, ref rc);
        // Only bakes that returned an id are reported.
        if (rc != Guid.Empty)
          obj_ids.Add(rc);
      }
    }
  }
}
