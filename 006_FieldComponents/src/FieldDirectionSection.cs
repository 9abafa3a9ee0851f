/*
 * Colours a section mesh by field direction. For each vertex, the tensor is unitized and its X, Y
 * and Z components, each in -1 to 1, are mapped to red, green and blue. Vertices with an invalid
 * or zero tensor are painted black.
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
  public class FieldDirectionSection : AbstractFieldSection
  {
    #region Constructor
    public FieldDirectionSection()
      : base("Direction Display", "FDir", "Display the force directions of a field section")
    {
    }
    #endregion

    #region Icon
    protected override System.Drawing.Bitmap Icon
    {
      get { return Properties.Resources.Component_FieldDirectionSection_24x24; }
    }
    #endregion

    #region ComponentGuid
    public override Guid ComponentGuid
    {
      get { return new Guid("{5BA20FAB-6D71-48ea-A98F-CB034DB6BBDC}"); }
    }
    #endregion

    #region PopulateMesh
    protected override void PopulateMesh(GH_Field field, Mesh mesh, IGH_DataAccess DA)
    {
      for (int i = 0; i < mesh.Vertices.Count; i++)
      {
        Point3f pt = mesh.Vertices[i];
        Vector3d dir = field.TensorAt(pt);
        if (!dir.IsValid)
        {
          mesh.VertexColors[i] = Color.Black;
          continue;
        }
        // Unitize returns false for a zero-length vector, which has no direction to encode.
        if (!dir.Unitize())
        {
          mesh.VertexColors[i] = Color.Black;
          continue;
        }

        // Maps -1..1 to 0..254. For example, (1, 0, 0) gives red 254, green 127, blue 127.
        double red = (dir.X + 1) * 127;
        double green = (dir.Y + 1) * 127;
        double blue = (dir.Z + 1) * 127;

        // The cast truncates toward zero, and the clamp keeps each channel within the 0 to 255
        // range that Color.FromArgb accepts.
        int red_int = Math.Min(Math.Max((int)red, 0), 255);
        int green_int = Math.Min(Math.Max((int)green, 0), 255);
        int blue_int = Math.Min(Math.Max((int)blue, 0), 255);

        mesh.VertexColors[i] = Color.FromArgb(red_int, green_int, blue_int);
      }
    }
    #endregion
  }
}
