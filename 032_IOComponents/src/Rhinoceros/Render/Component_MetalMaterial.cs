/*
 * Builds or edits a Rhino model material whose render content is the metal material type, from
 * optional name, colour, polish and bump inputs, and reads those same fields back out.
 * SolveInstance reads inputs in the order of the static inputs array, validates the Material/Name
 * pair, then copies the incoming material's attributes (or fresh ones), forces the render content
 * to the metal type, writes each supplied field and rebuilds the material.
 * VariableParameterMaintenance attaches named values to the two integer bump inputs so users can
 * choose options by name. Outputs are read back from the resulting material's fields, so they show
 * stored, clamped values rather than raw inputs.
 */
using Rhino;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Drawing;
using System.Linq;


namespace IOComponents.Rhinoceros.Render
{
  public class Component_MetalMaterial : ZuiComponent
  {
    /// <summary>
    /// SolveInstance reads these by position with an incrementing index, so reordering entries here
    /// changes which value each TryGetData call receives.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelRenderMaterial(){ Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true}, ParamRelevance.Binding),
      new ParamDefinition(new Param_String(){ Name = "Name", NickName = "N", Description = "The name of the material", Optional = true}, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour(){ Name = "Colour", NickName = "C", Description = "The colour of the material", Optional = true}, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number(){ Name = "Polish", NickName = "P", Description = "The amount of polish of the material\r\n[0.0..1.0]", Optional = true}, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer(){ Name = "Bump Texture", NickName = "Bt", Description = "Bump Texture: \r\n" + $"{(int)BumpTextureType.None}) None\r\n" + $"{(int)BumpTextureType.Hatch}) Hatch\r\n" + $"{(int)BumpTextureType.Crosshatch}) Crosshatch\r\n" + $"{(int)BumpTextureType.Dot}) Dots\r\n" + $"{(int)BumpTextureType.Grit}) Grit\r\n" + $"{(int)BumpTextureType.Leather}) Leather\r\n" + $"{(int)BumpTextureType.Speckle}) Speckle", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer(){ Name = "Bump Scale", NickName = "Bs", Description = "Bump Scale: \r\n" + $"{(int)BumpTextureSize.XXXS}) XXXS\r\n" + $"{(int)BumpTextureSize.XXS}) XXS\r\n" + $"{(int)BumpTextureSize.XS}) XS\r\n" + $"{(int)BumpTextureSize.Small}) Small\r\n" + $"{(int)BumpTextureSize.Medium}) Medium\r\n" + $"{(int)BumpTextureSize.Large}) Large\r\n" + $"{(int)BumpTextureSize.XL}) XL\r\n" + $"{(int)BumpTextureSize.XXL}) XXL\r\n" + $"{(int)BumpTextureSize.XXXL}) XXXL\r\n" + $"{(int)BumpTextureSize.XXXXL}) XXXXL", Optional = true }, ParamRelevance.Primary),
    };

    /// <summary>
    /// Written back by position in SolveInstance, so the order must match the order of the
    /// TrySetData calls there.
    /// </summary>
    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelRenderMaterial(){ Name = "Material", NickName = "M", Description = "The Rhino model material" }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String(){ Name = "Name", NickName = "N", Description = "The name of the material" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour(){ Name = "Colour", NickName = "C", Description = "The colour of the material" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number(){ Name = "Polish", NickName = "P", Description = "The amount of polish of the material\r\n[0.0..1.0]"  }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer(){ Name = "Bump Texture", NickName = "Bt", Description = "Bump Texture: \r\n" + $"{(int)BumpTextureType.None}) None\r\n" + $"{(int)BumpTextureType.Hatch}) Hatch\r\n" + $"{(int)BumpTextureType.Crosshatch}) Crosshatch\r\n" + $"{(int)BumpTextureType.Dot}) Dots\r\n" + $"{(int)BumpTextureType.Grit}) Grit\r\n" + $"{(int)BumpTextureType.Leather}) Leather\r\n" + $"{(int)BumpTextureType.Speckle}) Speckle" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer(){ Name = "Bump Scale", NickName = "Bs", Description = "Bump Scale: \r\n" + $"{(int)BumpTextureSize.XXXS}) XXXS\r\n" + $"{(int)BumpTextureSize.XXS}) XXS\r\n" + $"{(int)BumpTextureSize.XS}) XS\r\n" + $"{(int)BumpTextureSize.Small}) Small\r\n" + $"{(int)BumpTextureSize.Medium}) Medium\r\n" + $"{(int)BumpTextureSize.Large}) Large\r\n" + $"{(int)BumpTextureSize.XL}) XL\r\n" + $"{(int)BumpTextureSize.XXL}) XXL\r\n" + $"{(int)BumpTextureSize.XXXL}) XXXL\r\n" + $"{(int)BumpTextureSize.XXXXL}) XXXXL" }, ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.secondary | GH_Exposure.obscure; }
    }

    /// <summary>
    /// Grasshopper uses this id to recognise the component in saved definitions, so it must stay
    /// unchanged.
    /// </summary>
    public override Guid ComponentGuid
    {
      get { return new Guid("{6d7ea7d1-e88f-46a6-b376-25896a957420}"); }
    }

    protected override Bitmap Icon
    {
      get { return Properties.Resources.RenderMaterial_Metal_24x24; }
    }

    public Component_MetalMaterial()
    : base("Metal Material", "Metal Material", "Metal Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    protected override ParamDefinition[] Inputs
    {
      get { return inputs; }
    }

    protected override ParamDefinition[] Outputs
    {
      get { return outputs; }
    }

    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // Looked up by name, so a missing input yields -1 and is skipped.
      int paramBumpTypeIndex = Params.IndexOfInputParam("Bump Texture");
      if (paramBumpTypeIndex >= 0)
      {
        if (Params.Input[paramBumpTypeIndex] is Param_Integer paramBumpType)
        {
          // Clearing first keeps repeated maintenance calls from adding each named value twice.
          paramBumpType.ClearNamedValues();
          paramBumpType.AddNamedValue("None", (int)BumpTextureType.None);
          paramBumpType.AddNamedValue("Hatch", (int)BumpTextureType.Hatch);
          paramBumpType.AddNamedValue("Crosshatch", (int)BumpTextureType.Crosshatch);
          paramBumpType.AddNamedValue("Dots", (int)BumpTextureType.Dot);
          paramBumpType.AddNamedValue("Grit", (int)BumpTextureType.Grit);
          paramBumpType.AddNamedValue("Leather", (int)BumpTextureType.Leather);
          paramBumpType.AddNamedValue("Speckle", (int)BumpTextureType.Speckle);
        }
      }

      // Same by-name lookup as for the bump texture input; the list is cleared and refilled in the
      // same way.
      int paramBumpScaleIndex = Params.IndexOfInputParam("Bump Scale");
      if (paramBumpScaleIndex >= 0)
      {
        if (Params.Input[paramBumpScaleIndex] is Param_Integer paramBumpScale)
        {
          paramBumpScale.ClearNamedValues();
          paramBumpScale.AddNamedValue("XXXS", (int)BumpTextureSize.XXXS);
          paramBumpScale.AddNamedValue("XXS", (int)BumpTextureSize.XXS);
          paramBumpScale.AddNamedValue("XS", (int)BumpTextureSize.XS);
          paramBumpScale.AddNamedValue("Small", (int)BumpTextureSize.Small);
          paramBumpScale.AddNamedValue("Medium", (int)BumpTextureSize.Medium);
          paramBumpScale.AddNamedValue("Large", (int)BumpTextureSize.Large);
          paramBumpScale.AddNamedValue("XL", (int)BumpTextureSize.XL);
          paramBumpScale.AddNamedValue("XXL", (int)BumpTextureSize.XXL);
          paramBumpScale.AddNamedValue("XXXL", (int)BumpTextureSize.XXXL);
          paramBumpScale.AddNamedValue("XXXXL", (int)BumpTextureSize.XXXXL);
        }
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      // Material and Name come first and stop the solve when TryGetData reports failure; the
      // remaining inputs are read as nullable values that stay null when absent.
      if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderMaterial material)) return;
      if (!TryGetData(DA, inputs[index++].Param.Name, out string name)) return;
      TryGetData(DA, inputs[index++].Param.Name, out Color? colour);
      TryGetData(DA, inputs[index++].Param.Name, out double? polish);
      TryGetData(DA, inputs[index++].Param.Name, out BumpTextureType? bumpTexture);
      TryGetData(DA, inputs[index++].Param.Name, out BumpTextureSize? bumpScale);

      // A material and a string can only be the same reference when both are null, so valid is
      // false exactly when neither Material nor Name was supplied.
      var valid = ((object)material != (object)name);
      // These checks run only when the component has more than the Material input.
      if (Params.Input.Count > 1)
      {
        // When valid is false, name is null, so IsNullOrEmpty is true and this branch fires
        // whenever neither Material nor Name came in.
        if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
          return;
        }
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
          return;
        }
      }

      //make new material attributes when there's something to change
      if (AnyHasValue(name, colour, polish, bumpTexture, bumpScale))
      {
        //start with inputted or new material attributes
        var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();

        //assign name if changed
        if (name != null) attributes.Name = name;

        //make sure it's a metal material for the params to work
        if (attributes.RenderMaterial == null)
        {
          // With no render content yet, a new metal material is created so the metal field names
          // below exist.
          attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.MetalMaterialType) as RenderMaterial;
        }
        else if (attributes.RenderMaterial.TypeId != ContentUuids.MetalMaterialType)
        {
          // A non-metal content is replaced by a new metal one; MatchData carries over data from
          // the old content before the swap.
          var mat = RenderContentType.NewContentFromTypeId(ContentUuids.MetalMaterialType) as RenderMaterial;
          mat.MatchData(attributes.RenderMaterial);
          attributes.RenderMaterial = mat;
        }

        // The field setters use the null-conditional operator, so a failed cast from
        // NewContentFromTypeId leaves the fields unset instead of throwing.
        if (colour != null) attributes.RenderMaterial?.Fields.Set("color", new Color4f((Color)colour));

        //assign polish amount
        if (polish != null) attributes.RenderMaterial?.Fields.Set("polish-amount", RhinoMath.Clamp((double)polish, 0.0, 1.0));

        //bump texture
        if (bumpTexture != null) attributes.RenderMaterial?.Fields.Set("bump-type", ((BumpTextureType)RhinoMath.Clamp((int)bumpTexture, 0, 6)).ToString());

        //bump texture size
        if (bumpScale != null) attributes.RenderMaterial?.Fields.Set("bump-scale", RhinoMath.Clamp((int)bumpScale, 0, 9));

        //output material
        material = attributes.ToModelData() as ModelRenderMaterial;
      }

      // Material stays null when nothing was supplied, and then no outputs are set.
      if (material != null)
      {
        index = 0;
        // The Material output is null when valid is false, even if a material exists.
        TrySetData(DA, outputs[index++].Param.Name, () => valid ? material : null);
        TrySetData(DA, outputs[index++].Param.Name, () => material.Name);
        TrySetData(DA, outputs[index++].Param.Name, () => material.GetFieldValue<Color4f>("color")?.AsSystemColor());
        TrySetData(DA, outputs[index++].Param.Name, () => material.GetFieldValue<double>("polish-amount"));
        // bump-type is stored as an enum name, so it is parsed back to its integer; a value that
        // fails to parse gives a null output.
        TrySetData(DA, outputs[index++].Param.Name, () => Enum.TryParse(material.GetFieldValue<string>("bump-type"), out BumpTextureType type) ? (int)type : default(int?));
        TrySetData(DA, outputs[index++].Param.Name, () => material.GetFieldValue<int>("bump-scale"));
      }
    }
  }
}
