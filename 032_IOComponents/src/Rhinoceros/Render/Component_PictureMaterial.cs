/*
 * Builds or edits a Picture render material from Grasshopper inputs. SolveInstance reads an
 * optional existing material, a name, a bitmap texture, a self-illumination flag and a
 * transparency, in the order of the static inputs array. When any editable value is present, it
 * copies the material's attributes or starts new ones, makes the render content a Picture
 * material, writes the supplied fields and rebuilds the model material. The result is then written
 * to the outputs together with its name, texture, self-illumination and transparency, in the order
 * the static outputs array fixes.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;

using static IOComponents.ModuleOptions;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// Instantiates a Picture Material
  /// </summary>
  public class Component_PictureMaterial : ZuiComponent
  {
    #region Static

    /// <summary>
    /// SolveInstance reads these input definitions by position with a running index, so reordering
    /// entries here changes which value each read receives. Every input is optional, so the
    /// component can run with only a name or only a material.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition
      (
        new Param_ModelRenderMaterial
        {
          Name = "Material",
          NickName = "M",
          Description = "The Rhino model material",
          Optional = true
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_String
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the material",
          Optional = true
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_ModelRenderTexture
        {
          Name = "Texture",
          NickName = "T",
          Description = "Texture",
          Optional = true
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_Boolean
        {
          Name = "Self Illuminate",
          NickName = "I",
          Description = "Self illuminate",
          Optional = true
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number
        {
          Name = "Transparency",
          NickName = "T",
          Description =
          "The transparency of the material\r\n[0.0..1.0]",
          Optional = true
        },
        ParamRelevance.Primary
      ),
    };

    /// <summary>
    /// SolveInstance writes these output definitions by position, so their order must stay aligned
    /// with its five TrySetData calls.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition
      (
        new Param_ModelRenderMaterial
        {
          Name = "Material",
          NickName = "M",
          Description = "The Rhino model material"
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_String
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the material"
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_ModelRenderTexture
        {
          Name = "Texture",
          NickName = "T",
          Description = "Texture"
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_Boolean
        {
          Name = "Self Illuminate",
          NickName = "I",
          Description = "Self illuminate"
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number
        {
          Name = "Transparency",
          NickName = "T",
          Description =
          "The transparency of the material\r\n[0.0..1.0]"
        },
        ParamRelevance.Primary
      )
    };


    public override GH_Exposure Exposure => GH_Exposure.secondary;

    public override Guid ComponentGuid => new Guid("{f297e0ca-febe-4e8a-a959-412173777264}");

    protected override Bitmap Icon => Properties.Resources.RenderMaterial_Picture_24x24;

    #endregion


    #region Constructors

    public Component_PictureMaterial() : base
      (
        "Picture Material",
        "Picture Material",
        "Picture Material",
        ComponentsCategory,
        MaterialsSubcategory
      ) { }

    #endregion


    #region ZuiComponent overrides

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      // A failed read of the material or the name stops the solve, while the next three reads
      // ignore their result and leave null when nothing is supplied.
      if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderMaterial material))
        return;

      if (!TryGetData(DA, inputs[i++].Param.Name, out string name))
        return;

      TryGetData(DA, inputs[i++].Param.Name, out ModelRenderTexture texture);

      TryGetData(DA, inputs[i++].Param.Name, out bool? selfIlluminate);

      TryGetData(DA, inputs[i++].Param.Name, out double? transparency);


      // A material to modify or a name to create one is required, but these checks run only when
      // more than one input is shown on the component.
      bool valid = material != null || name != null;
      if (Params.Input.Count > 1)
      {
        if (!valid)
        {
          // When neither a material nor a name is given, name is null at this point, so the
          // warning is raised and nothing is output.
          if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
              "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
            return;
          }
        }

        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
          return;
        }
      }


      // Nothing is rebuilt unless at least one editable value arrived, so an incoming material
      // with no edits passes straight to the outputs.
      if (AnyHasValue(name, texture, selfIlluminate, transparency))
      {
        var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();

        if (name != null)
          attributes.Name = name;

        // Missing render content gets a fresh Picture material. Content of another type is
        // replaced by a new Picture material that first takes over the shared data through
        // MatchData, so the edits below target a Picture material.
        if (attributes.RenderMaterial is null)
          attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PictureMaterialType) as RenderMaterial;
        else if (attributes.RenderMaterial.TypeId != ContentUuids.PictureMaterialType)
        {
          var newMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PictureMaterialType) as RenderMaterial;
          newMaterial.MatchData(attributes.RenderMaterial);
          attributes.RenderMaterial = newMaterial;
        }

        if (texture != null)
        {
          var renderTexture = texture.AsRenderTexture();
          // Only simple bitmap and bitmap texture types are accepted, and any other texture type
          // ends the solve with an error before the rebuilt material is produced.
          if (renderTexture.TypeId != ContentUuids.SimpleBitmapTextureType && renderTexture.TypeId != ContentUuids.BitmapTextureType)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{renderTexture.Name}' is not a valid bitmap texture type.");
            return;
          }

          // A copy of the texture is attached under the bitmap-texture slot, which is also the
          // slot read back for the Texture output.
          attributes.RenderMaterial?.SetChild(renderTexture.MakeCopy(), "bitmap-texture");
        }
        
        if (selfIlluminate.HasValue)
          attributes.RenderMaterial?.Fields.Set("self-illuminated", selfIlluminate.Value);
        
        // Transparency is clamped to 0..1, so 1.5 is stored as 1.0 and -0.2 as 0.0.
        if (transparency.HasValue)
          attributes.RenderMaterial?.Fields.Set("transparency", RhinoMath.Clamp(transparency.Value, 0.0, 1.0));

        material = attributes.ToModelData() as ModelRenderMaterial;
      }

      if (material != null)
      {
        int j = 0;

        // The Material output is null when neither a material nor a name was supplied, while the
        // other outputs still read back from the material's fields.
        TrySetData(DA, outputs[j++].Param.Name, () => valid ? material : null);
        TrySetData(DA, outputs[j++].Param.Name, () => material.Name);
        TrySetData(DA, outputs[j++].Param.Name, () => material.GetChildTexture("bitmap-texture"));
        TrySetData(DA, outputs[j++].Param.Name, () => material.GetFieldValue<bool>("self-illuminated", null));
        TrySetData(DA, outputs[j++].Param.Name, () => material.GetFieldValue<double>("transparency", null));
      }
    }

    #endregion
  }
}
