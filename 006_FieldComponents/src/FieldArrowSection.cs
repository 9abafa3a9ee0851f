/*
 * Samples a field's tensor on a grid over a rectangle and previews each sample as a double-headed
 * arrow; it has no outputs. SolveInstance reads the field, rectangle and sample count, asks
 * AbstractFieldSection.ComputeWH for a grid of w by h cells, and passes each cell to SampleLine,
 * which returns one line per cell or Line.Unset. Valid lines and their combined bounding box build
 * up in two fields. Those fields are cleared on the first iteration and added to on later ones.
 * ClippingBox and DrawViewportWires then read them to draw the arrows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;

using Rhino.Geometry;

using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.GUI.Gradient;
using Grasshopper.Kernel.Parameters;

namespace FieldComponents
{
  public class FieldArrowSection : GH_Component
  {
    /// <summary>
    /// Arrows collected from every iteration of the current solution; stays null until the first
    /// solve, which DrawViewportWires checks for.
    /// </summary>
    List<Line> m_arrows;
    /// <summary>
    /// Union of all arrow bounding boxes, added to the clipping box so arrows outside the other
    /// preview geometry are not clipped.
    /// </summary>
    BoundingBox m_arrowBox;

    #region Constructor
    public FieldArrowSection()
      : base("Tensor Display", "FTensor", "Display the tensor vectors of a field section", "Vector", "Field")
    {
    }
     #endregion

    #region RegisterInputParams
    // Input parameters
    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field to evaluate", GH_ParamAccess.item);
      pManager.AddRectangleParameter("Section", "S", "Rectangle describing section", GH_ParamAccess.item);
      pManager.AddIntegerParameter("Samples", "N", "Section sample count indicator", GH_ParamAccess.item, 1000);
    }
    #endregion

    #region RegisterOutputParams
    // Output parameters
    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
    }
    #endregion

    #region Icon
    protected override System.Drawing.Bitmap Icon
    {
      get { return Properties.Resources.Component_FieldArrowSection_24x24; }
    }
    #endregion

    #region Exposure
    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.quarternary | GH_Exposure.obscure; }
    }
    #endregion

    #region ComponentGuid
    public override Guid ComponentGuid
    {
      get { return new Guid("{08619B6D-F9C4-4cb2-ADCD-90959F08DC0D}"); }
    }
    #endregion

    #region SolveInstance
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Clear the lists only on the first iteration, so that several fields or sections in one
      // solution all add their arrows.
      if (DA.Iteration == 0)
      {
        m_arrows = new List<Line>();
        m_arrowBox = BoundingBox.Empty;
      }

      GH_Field field = null;
      if (!DA.GetData(0, ref field))
        return;

      Rectangle3d section = Rectangle3d.Unset;
      if (!DA.GetData(1, ref section))
        return;

      int count = 0;
      if (!DA.GetData(2, ref count))
        return;
      // A non-positive count only adds a warning; execution still goes on to ComputeWH.
      if (count <= 0)
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "A positive count is required");

      int w, h;
      AbstractFieldSection.ComputeWH(section, count, out w, out h);
      if (w == 0 || h == 0)
        return;

      // Cell sizes as fractions of the rectangle's intervals. For example, with X from 0 to 10 and
      // w = 4, div_w is 0.25 and cell i = 1 spans 2.5 to 5.
      double div_w = 1.0 / w;
      double div_h = 1.0 / h;

      for (int i = 0; i < w; i++)
      {
        double x_min = section.X.ParameterAt(i * div_w);
        double x_max = section.X.ParameterAt((i + 1) * div_w);

        for (int j = 0; j < h; j++)
        {
          double y_min = section.Y.ParameterAt(j * div_h);
          double y_max = section.Y.ParameterAt((j + 1) * div_h);
          // Each cell uses the section's own plane, so its centre and size are measured in that
          // plane.
          Rectangle3d rect = new Rectangle3d(section.Plane, new Interval(x_min, x_max), new Interval(y_min, y_max));
          Line line = SampleLine(field, rect);
          if( line.IsValid )
          {
            m_arrows.Add(line);
            m_arrowBox.Union(line.BoundingBox);
          }
        }
      }
    }

    Line SampleLine(GH_Field field, Rectangle3d cell)
    {
      Point3d center = cell.Center;
      double scale = 0.45 * Math.Min(Math.Abs(cell.Width), Math.Abs(cell.Height));
      if (scale <= 0)
        return Line.Unset;

      Vector3d deriv = field.TensorAt(center);
      if (!deriv.IsValid)
        return Line.Unset;

      // A zero vector has no direction to unitize, so the cell gets no arrow.
      if (deriv.IsZero)
        return Line.Unset;

      deriv.Unitize();
      deriv *= scale;

      // The line is centred on the cell, running from centre minus the scaled direction to centre
      // plus it.
      return new Line(center - deriv, center + deriv);
    }

    #region DrawViewportWires
    public override Rhino.Geometry.BoundingBox ClippingBox
    {
      get
      {
        BoundingBox rc = base.ClippingBox;
        rc.Union(m_arrowBox);
        return rc;
      }
    }

    public override void DrawViewportWires(IGH_PreviewArgs args)
    {
      base.DrawViewportWires(args);

      if (m_arrows != null)
      {
        Color color = Attributes.Selected ? args.WireColour_Selected : args.WireColour;
        foreach (Line line in m_arrows)
          args.Display.DrawLineArrow(line, color, 2, 0.25 * line.Length);
      }
    }
    #endregion

    #endregion
  }
}
