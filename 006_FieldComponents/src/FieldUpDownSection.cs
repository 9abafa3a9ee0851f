/*
 * Colours a section mesh by how far the field points through the section rather than along it. Two
 * colour inputs are added after the base inputs. For each vertex, PopulateMesh unitizes the
 * tensor, expresses it in the section plane's frame, and uses its out-of-plane component, from -1
 * to 1, to pick a colour on a two-grip gradient between the negative and positive colours.
 */
using System;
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
  public class FieldUpDownSection : AbstractFieldSection
  {
    #region Constructor
    public FieldUpDownSection()
      : base("Perpendicular Display", "FPerp", "Display the perpendicularity of a field through a section")
    {
    }
    #endregion

    #region Icon
    protected override System.Drawing.Bitmap Icon
    {
      get { return Properties.Resources.Component_FieldPerpendicularSection_24x24; }
    }
    #endregion

    #region ComponentGuid
    public override Guid ComponentGuid
    {
      get { return new Guid("{BF106E4C-68F4-476f-B05B-9C15FB50E078}"); }
    }
    #endregion

    #region RegisterInputParams
    // Add parameters for colors of +/- forces
    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      // Base inputs come first, so the colours added here are the ones read at indices 3 and 4 in
      // PopulateMesh.
      base.RegisterInputParams(pManager);
      pManager.AddColourParameter("Positive Colour", "C+", 
        "Colour for positive (straight up) forces", GH_ParamAccess.item, Color.White);
      pManager.AddColourParameter("Negative Colour", "C-",
        "Colour for negative (straight down) forces", GH_ParamAccess.item, Color.Black);
    }
    #endregion

    #region PopulateMesh
    // Create a single gradient on mesh vertices
    protected override void PopulateMesh(GH_Field field, Mesh mesh, IGH_DataAccess DA)
    {
      Rectangle3d section = Rectangle3d.Unset;
      if (!DA.GetData(1, ref section))
        return;

      Color color_pos = Color.White;
      Color color_neg = Color.Black;

      // If either colour cannot be read, the method returns and leaves the mesh colours as they
      // are.
      if (!DA.GetData(3, ref color_pos))
        return;
      if (!DA.GetData(4, ref color_neg))
        return;
      
      // Maps the section plane onto world XY, so a direction along the section's normal ends up
      // with Z = 1 and a direction lying in the section ends up with Z = 0.
      Transform xform = Transform.PlaneToPlane(section.Plane, Plane.WorldXY);

      GH_Gradient grad = new GH_Gradient();
      // Z = -1 gives the negative colour, Z = 1 the positive one, and Z = 0 an even blend of the
      // two.
      grad.AddGrip(-1, color_neg);
      grad.AddGrip(1, color_pos);

      for (int i = 0; i < mesh.Vertices.Count; i++)
      {
        Point3f pt = mesh.Vertices[i];
        Vector3d dir = field.TensorAt(pt);
        if (!dir.IsValid)
        {
          // Invalid or zero tensors get the midpoint colour, the same as a direction lying flat in
          // the section.
          mesh.VertexColors[i] = grad.ColourAt(0);
          continue;
        }
        if (!dir.Unitize())
        {
          mesh.VertexColors[i] = grad.ColourAt(0);
          continue;
        }
        dir.Transform(xform);
        mesh.VertexColors[i] = grad.ColourAt(dir.Z);
      }
    }
    #endregion
  }
}
