/*
 * Wraps an input texture in an InvertTexture render texture and outputs the result as a new model
 * render texture. When the optional input carries no texture, the output is set to an empty value.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_InvertTexture : ZuiComponent
  {
    #region Inputs/Outputs

    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture to invert", Optional = true }, ParamRelevance.Binding),
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "The inverted texture" }, ParamRelevance.Binding),
    };

    public override GH_Exposure Exposure => GH_Exposure.hidden;
    public override Guid ComponentGuid => new Guid("A6DAA591-5929-410D-AF8F-F8EE5A07B4C9");

    #endregion Inputs/Outputs

    public Component_InvertTexture() : base("Invert Texture", "Invert Texture", "Apply a invert filter to an existing texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      // When TryGetData reports failure, the solve ends without setting the output.
      if (!TryGetData<ModelRenderTexture>(DA, inputs[i++].Param.Name, out var original))
        return;

      // This stays null when original is null, so the output below is set to an empty value
      // instead of a texture.
      ModelRenderTexture invert = default;

      if (original is object)
      {
        // custom texture logic -------------------------------------------

        // Create a new Attributes object
        var attributes = new ModelRenderTexture.Attributes();

        // Use the custom render texture

        attributes.RenderTexture = new Rhinoceros.Render.Types.InvertTexture(original.ToRenderTexture());

        // ----------------------------------------------------------------

        invert = attributes.ToModelData() as ModelRenderTexture;
      }

      int o = 0;

      // The lambda defers reading invert until TrySetData asks for the value.
      TrySetData(DA, outputs[o++].Param.Name, () => invert);
    }
  }
}
