/*
 * Colours a section mesh by field strength. The length of the tensor at each vertex is stored
 * first, and each stored value is then looked up on a fixed multi-colour gradient. The gradient's
 * grips sit at powers of ten from 0 up to 1e10, so magnitudes that differ by orders of magnitude
 * still get visibly different colours.
 */
using System;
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
  public class FieldScalarSection : AbstractFieldSection
  {
    #region Constructor
    public FieldScalarSection()
      : base("Scalar Display", "FScalar", "Display the scalar values of a field section")
    {
    }
    #endregion

    #region Icon
    protected override System.Drawing.Bitmap Icon
    {
      get { return Properties.Resources.Component_FieldStrengthSection_24x24; }
    }
    #endregion

    #region ComponentGuid
    public override Guid ComponentGuid
    {
      get { return new Guid("{55F9CE6A-490C-4f25-A536-A3D47B794752}"); }
    }
    #endregion

    #region PopulateMesh
    // Create a single gradient on mesh vertices
    protected override void PopulateMesh(GH_Field field, Mesh mesh, IGH_DataAccess DA)
    {
      double[] values = new double[mesh.Vertices.Count];
      double min = double.MaxValue;
      double max = double.MinValue;
      int i;

      // First compute a sample value each mesh vertex, and the min/max
      // vertex value
      for (i = 0; i < mesh.Vertices.Count; i++)
      {
        // Starts as NaN so that a vertex with an invalid tensor keeps a marker value instead of a
        // magnitude.
        values[i] = double.NaN;
        Point3f pt = mesh.Vertices[i];
        Vector3d deriv = field.TensorAt(pt);
        if (deriv.IsValid)
        {
          // The scalar shown is the vector's magnitude, so it is never negative, and the grip at 0
          // covers the lowest end.
          double val = deriv.Length;
          values[i] = val;
          min = Math.Min(min, val);
          max = Math.Max(max, val);
        }
      }

      // Convert the values to a color gradient
      GH_Gradient grad = new GH_Gradient();
      // Grips use absolute magnitudes, not values normalised to the sampled range. A value of 5
      // falls between the grips at 1 and 10 and is coloured between them.
      grad.AddGrip(0.0, Color.Black);
      grad.AddGrip(0.00001, Color.FromArgb(165, 0, 0));
      grad.AddGrip(0.0001, Color.FromArgb(245, 0, 0));
      grad.AddGrip(0.001, Color.FromArgb(255, 40, 0));
      grad.AddGrip(0.01, Color.FromArgb(250, 90, 0));
      grad.AddGrip(0.1, Color.FromArgb(230, 140, 0));
      grad.AddGrip(1.0, Color.FromArgb(200, 175, 0));
      grad.AddGrip(10, Color.FromArgb(150, 200, 0));
      grad.AddGrip(100, Color.FromArgb(100, 220, 25));
      grad.AddGrip(1000, Color.FromArgb(45, 240, 110));
      grad.AddGrip(10000, Color.FromArgb(45, 230, 175));
      grad.AddGrip(100000, Color.FromArgb(90, 195, 225));
      grad.AddGrip(1000000, Color.FromArgb(155, 195, 255));
      grad.AddGrip(10000000000, Color.White);

      // Fills the vertex-colour list with one colour per vertex, so the indexed writes below have
      // a slot for every vertex.
      mesh.VertexColors.CreateMonotoneMesh(grad.ColourAt(0.5));

      // Go through each vertex and set the color values
      for (i = 0; i < values.Length; i++)
        mesh.VertexColors[i] = grad.ColourAt(values[i]);
    }
    #endregion
  }
}
