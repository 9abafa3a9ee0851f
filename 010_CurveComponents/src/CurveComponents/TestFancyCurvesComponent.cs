using Grasshopper;
using Grasshopper.Kernel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Rhino.Geometry;
using System.Drawing;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Display;
using Rhino.DocObjects;

namespace CurveComponents
{
  [Guid("DA959126-6D4B-48FD-A51C-56BEBBA2C2A4")]
  public class TestFancyCurvesComponent : Grasshopper.Kernel.GH_Component
  {
    /// <summary>
    /// Pens and curves collected across all iterations of one solution; rebuilt on iteration 0 so
    /// earlier solutions never draw.
    /// </summary>
    List<Tuple<DisplayPen, Curve>> _curvesToDraw = new List<Tuple<DisplayPen, Curve>>();

    /// <summary>
    /// Each implementation of GH_Component must provide a public 
    /// constructor without any arguments.
    /// Category represents the Tab in which the component will appear, 
    /// Subcategory the panel. If you use non-existing tab or panel names, 
    /// new tabs/panels will automatically be created.
    /// </summary>
    public TestFancyCurvesComponent()
      : base("Fancy Curves", "Fancy Curves",
          "Test new curve options",
          "Display", "Viewport")
    {
    }

    public override Guid ComponentGuid
    {
      // Reads the Guid attribute on the class, so that attribute must stay fixed or saved
      // definitions lose this component.
      get { return GetType().GUID; }
    }

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.hidden; }
    }

    /// <summary>
    /// Registers all the input parameters for this component.
    /// </summary>
    protected override void RegisterInputParams(GH_Component.GH_InputParamManager mgr)
    {
      mgr.AddCurveParameter("Curve", "Crv", "Curves to draw", GH_ParamAccess.item);
      // Every input has a default, so only the curve must be connected.
      mgr.AddColourParameter("Colour", "C", "Colour to draw curves with", GH_ParamAccess.item, Color.Black);
      mgr.AddNumberParameter("Thickness", "Thk", "Thickess for drawing curves", GH_ParamAccess.item, 1);
      mgr.AddIntegerParameter("CapStyle", "Cap", "How to draw ends of open curve", GH_ParamAccess.item, 0);
      mgr.AddIntegerParameter("JoinStyle", "Join", "How to draw corners in curves", GH_ParamAccess.item, 0);
      // Default single 0 entry means a pattern call is always made, even with nothing wired in.
      mgr.AddNumberParameter("Pattern", "Ptn", "Dash and gap pattern", GH_ParamAccess.list, 0);
      mgr.AddBooleanParameter("PatternBySegment", "BySeg", "Restart pattern at corners", GH_ParamAccess.item, true);
      // Default offset passes through the float cast unchanged; other values lose precision when
      // narrowed to float.
      mgr.AddNumberParameter("PatternOffset", "O", "Offset to apply to patter", GH_ParamAccess.item, Rhino.RhinoMath.UnsetSingle);
      mgr.AddBooleanParameter("WorldPatternLengths", "W", "Patterns are defined and drawn in world lengths (if false, then scree lengths", GH_ParamAccess.item, true);
      // Negative taper position means no taper; see the check in SolveInstance.
      mgr.AddNumberParameter("TaperPosition", "TPos", "Position along curve to apply taper", GH_ParamAccess.item, -1.0);
      mgr.AddNumberParameter("TaperThickness", "TThk", "Thickness at TaperPosition", GH_ParamAccess.item, 1.0);
    }

    /// <summary>
    /// Registers all the output parameters for this component.
    /// </summary>
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
    }

    /// <summary>
    /// This is the method that actually does the work.
    /// </summary>
    /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
    /// to store data in output parameters.</param>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // if this is the first instance of the component, clear out old curves to be drawn
      if (DA.Iteration == 0)
      {
        _curvesToDraw = new List<Tuple<DisplayPen, Curve>>();
      }

      // extract data from input parameters
      Curve c = null;
      DA.GetData(0, ref c);
      if (c is null)
      {
        // no curve - nothing to draw
        return;
      }
      // Fresh pen per curve so each curve keeps its own style in the draw list.
      DisplayPen pen = new DisplayPen();
      Color color = Color.Empty;
      if (DA.GetData(1, ref color))
      {
        pen.Color = color;
      }
      double thickness = 0.0;
      if (DA.GetData(2, ref thickness))
      {
        pen.Thickness = (float)thickness;
      }
      // Reused for cap and join; each read only succeeds with its own input's value.
      int enumValue = 0;
      if (DA.GetData(3, ref enumValue))
      {
        // Cast through byte, so integers outside 0..255 wrap, e.g. 257 becomes 1, before becoming
        // a cap style.
        pen.CapStyle = (LineCapStyle)(byte)enumValue;
      }
      if (DA.GetData(4, ref enumValue))
      {
        pen.JoinStyle = (LineJoinStyle)(byte)enumValue;
      }
      List<double> patternParam = new List<double>();
      if (DA.GetDataList(5, patternParam))
      {
        List<float> pattern = new List<float>(patternParam.Count);
        foreach (var p in patternParam)
        {
          // Doubles are narrowed to float; very large or precise values lose accuracy.
          pattern.Add((float)p);
        }
        pen.SetPattern(pattern);
      }
      bool bySegment = true;
      if (DA.GetData(6, ref bySegment))
      {
        pen.PatternBySegment = bySegment;
      }
      double patternOffset = 0;
      if (DA.GetData(7, ref patternOffset))
      {
        pen.PatternOffset = (float)patternOffset;
      }
      bool worldUnits = true;
      if (DA.GetData(8, ref worldUnits))
      {
        pen.PatternLengthInWorldUnits = worldUnits;
      }
      // if a taper position is specified, then apply the taper
      double taperPosition = -1.0;
      double taperThickness = 1.0;
      // Both inputs must read; with the default position of -1 no taper is set.
      if (DA.GetData(9, ref taperPosition) && DA.GetData(10, ref taperThickness))
      {
        if (taperPosition >= 0.0)
        {
          // Start and end thickness equal the pen thickness; the point is position then thickness
          // at that position.
          pen.SetTaper(pen.Thickness, pen.Thickness, new Point2f((float)taperPosition, (float)taperThickness));
        }
      }

      // add curve and target to the list of items to be drawn
      _curvesToDraw.Add(Tuple.Create(pen, c));
    }

    /// <summary>
    /// Draw viewport curves.
    /// </summary>
    public override void DrawViewportWires(IGH_PreviewArgs args)
    {
      // Draws whatever the last solution collected, one pen per curve.
      foreach (Tuple<DisplayPen, Curve> curve in _curvesToDraw)
      {
        args.Display.DrawCurve(curve.Item2, curve.Item1);
      }
      base.DrawViewportWires(args);
    }
  }
}
