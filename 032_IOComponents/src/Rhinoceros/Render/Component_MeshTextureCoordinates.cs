/*
 * Passes a mesh through and, when a list of points is also supplied, gives it new texture
 * coordinates taken from those points, one per vertex. The points are reused cyclically when there
 * are fewer of them than vertices. Without points, the mesh is left as it is and only its current
 * texture coordinates are read back. Both outputs come from the same final mesh, so the coordinate
 * output always matches the mesh output.
 */
using System;

using System.Drawing;

using System.Linq;


using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino.Geometry;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_MeshTextureCoordinates : ZuiComponent
  {
    #region Params
    /// <summary>
    /// SolveInstance reads these inputs by position through a running index, so the order of
    /// entries here must match the order of its reads.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
      {
        new ParamDefinition(new Param_Mesh
        {
          Name = "Mesh",
          NickName = "M",
          Description = "Base mesh",
        }, ParamRelevance.Binding),

        new ParamDefinition(new Param_Point
        {
          Name = "Coordinates",
          NickName = "C",
          Description = "The list of 2D texture coordinates to assign to the mesh",
          Optional = true,
          Access = GH_ParamAccess.list
        }, ParamRelevance.Primary),
      };

    /// <summary>
    /// These are written by position in SolveInstance, in the same way as the inputs.
    /// </summary>
    static readonly ParamDefinition[] outputs = new ParamDefinition[]
      {
        new ParamDefinition(new Param_Mesh
        {
          Name = "Mesh",
          NickName = "M",
          Description = "Base mesh",
        }, ParamRelevance.Binding),

        new ParamDefinition(new Param_Point
        {
          Name = "Coordinates",
          NickName = "C",
          Description = "The list of 2D texture coordinates assigned to the mesh",
          Access = GH_ParamAccess.list
        }, ParamRelevance.Primary),
      };
    #endregion

    #region ---- properties ----
    /// <summary>
    /// Gets the component's exposure in the Component tab palette.
    /// To hide a component, change this value to GH_Exposure.hidden.
    /// </summary>
    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

    /// <summary>Gets the unique ID for this component. Do not change this ID after release.</summary>
    public override Guid ComponentGuid => new Guid("{2b4b1caa-1b57-4a0a-b543-6de92acff851}");

    /// <summary>
    /// When Icon field is overridden, returns an icon (24x24 pixels).
    /// </summary>
    protected override Bitmap Icon => Resources.TextureCoordinates_24x24;

    #endregion

    /// <summary>
    /// Initializes a new instance of the Component_MeshTextureCoordinates class.
    /// </summary>
    public Component_MeshTextureCoordinates()
      : base(
        "Mesh Texture Coordinates",
        "Texture Coordinates",
        $"Get or set the texture coordinates of a mesh",
        ModuleOptions.ComponentsCategory,
        ModuleOptions.ObjectRenderAttributes)
    { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      // The mesh is required, and a failed read ends the solve with no outputs set. The coordinate
      // read's result is ignored, so pts can be null when nothing is connected.
      if (!TryGetData(DA, inputs[i++].Param.Name, out GH_Mesh mesh)) return;
      TryGetDataList(DA, inputs[i++].Param.Name, out Point3d[] pts);

      Mesh mesh_value = mesh.Value;

      // Both values must be present to assign coordinates. Otherwise the incoming mesh is passed
      // on unchanged.
      if (mesh_value is not null && pts is not null)
      {
        // Works on a copy so that the upstream mesh, which other components may share, keeps its
        // own coordinates. Clearing first leaves exactly one coordinate per vertex after the loop.
        mesh_value = mesh_value.DuplicateMesh();
        mesh_value.TextureCoordinates.Clear();

        for (int j = 0; j < mesh_value.Vertices.Count; j++)
        {
          // Wraps the vertex index into the point list. For example, 5 vertices and 2 points give
          // indices 0, 1, 0, 1, 0.
          int ptIndex = Grasshopper.Kernel.GH_MathUtil.WrapInteger(j, pts.Length);
          mesh_value.TextureCoordinates.Add(pts[ptIndex]);
        }

        mesh = new GH_Mesh(mesh_value);
      }



      // Restarts the running index for the output table.
      i = 0;

      TrySetData(DA, outputs[i++].Param.Name, () => mesh);
      // The null-conditionals let a null mesh or null coordinate list produce an empty output
      // instead of throwing.
      TrySetDataList(DA, outputs[i++].Param.Name, () => mesh?.Value?.TextureCoordinates?.ToArray());
    }
  }
}
