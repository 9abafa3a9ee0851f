/*
 * Sets the name and display shader of a Rhino model material, either changing an incoming material
 * or creating a new one. Inputs are read in array order. When a Name or Shader is given, a
 * Material or Name must be present, and a supplied name must be a valid component name. The
 * material is then rebuilt from its attributes. The outputs report the result, and the shader
 * output is cast back from the material.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using System;

using System.Drawing;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_ModelMaterial : ZuiComponent
  {
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelRenderMaterial(){ Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true  }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String(){ Name = "Name", NickName = "N", Description = "The name of the material", Optional = true  }, ParamRelevance.Primary),
      new ParamDefinition(new Param_OGLShader(){ Name = "Shader", NickName = "S", Description = "The display material (ie. shader)", Optional = true  }, ParamRelevance.Primary),
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelRenderMaterial(){ Name = "Material", NickName = "M", Description = "The Rhino model material."  }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String(){ Name = "Name", NickName = "N", Description = "The name of the material"  }, ParamRelevance.Primary),
      new ParamDefinition(new Param_OGLShader(){ Name = "Shader", NickName = "S", Description = "The display material (ie. shader)"  }, ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.primary; }
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{7062df7c-7f0e-484b-9354-902a8762499a}"); }
    }

    protected override Bitmap Icon
    {
      get { return Properties.Resources.RenderMaterial_ModelMaterial_24x24; }
    }

    public Component_ModelMaterial()
    : base("Material Shader", "Shader", "Material Shader", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    protected override ParamDefinition[] Inputs
    {
      get { return inputs; }
    }

    protected override ParamDefinition[] Outputs
    {
      get { return outputs; }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderMaterial material)) return;
      if (!TryGetData(DA, inputs[index++].Param.Name, out string name)) return;
      TryGetData(DA, inputs[index++].Param.Name, out GH_Material shader);

      // The two references are equal only when both are null, so valid means a Material or a Name
      // was supplied.
      var valid = ((object)material != (object)name);
      // With neither Name nor Shader, the incoming material passes through unchanged and no
      // validation happens.
      if (AnyHasValue(name, shader))
      {
        if (!valid && string.IsNullOrEmpty(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material,\r\nor use the 'Material' input to modify an existing one.");
          return;
        }
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
          return;
        }
        var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();
        if (shader != null)
        {
          // The material derived from the shader supplies notes, tags and render content. Its name
          // becomes the path only for a new material whose shader type isn't Shader.
          var renderMaterial = shader.MaterialBestGuess();
          if (material == null && shader.Type != GH_Material.MaterialType.Shader) attributes.Path = renderMaterial.Name ?? string.Empty;
          attributes.Notes = renderMaterial.Notes;
          attributes.Tags = renderMaterial.Tags;
          attributes.RenderMaterial = renderMaterial;
        }
        // Assigned after the shader branch, so an explicit Name overrides any path taken from the
        // shader's material.
        if (name != null) attributes.Path = name;
        material = attributes.ToModelData() as ModelRenderMaterial;
      }

      if (material != null)
      {
        index = 0;
        TrySetData(DA, outputs[index++].Param.Name, () => valid ? material : null);
        TrySetData(DA, outputs[index++].Param.Name, () => material.Name);
        // The shader output reuses the shader variable as the cast target and is null when the
        // material can't be cast to GH_Material.
        TrySetData(DA, outputs[index++].Param.Name, () => material.CastTo(out shader) ? shader : null);
      }
    }
  }
}
