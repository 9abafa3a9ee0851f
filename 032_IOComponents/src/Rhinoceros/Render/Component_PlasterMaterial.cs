/*
 * Builds or edits a Plaster render material from an optional existing material, a name and a
 * colour. SolveInstance reads the inputs in the order of the static inputs array and checks that a
 * material or a valid name is present. When a name or colour is supplied, it copies the material's
 * attributes or starts new ones. The render content is created as, or converted to, the Plaster
 * type, and the colour is written to its color field. The rebuilt material is sent to the outputs,
 * with its name and colour read back.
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
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Render;

using static IOComponents.ModuleOptions;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// Instantiates a Plaster Material
  /// </summary>
  public class Component_PlasterMaterial : ZuiComponent
  {
    #region Static

    /// <summary>
    /// SolveInstance reads these inputs by position, so the order here must match its three reads.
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
        new Param_Colour
        {
          Name = "Colour",
          NickName = "C",
          Description = "The colour of the material",
          Optional = true
        },
        ParamRelevance.Primary
      ),
    };

    /// <summary>
    /// Outputs are written by position, and the third entry receives the colour read back from the
    /// material's color field.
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
        new Param_Colour
        {
          Name = "Colour",
          NickName = "C",
          Description = "The colour of the material"
        },
        ParamRelevance.Primary
      ),
    };


    public override GH_Exposure Exposure => GH_Exposure.secondary;

    public override Guid ComponentGuid => new Guid("{9c2f7b7b-b678-4c3a-b113-963c2e58a854}");

    protected override Bitmap Icon => Properties.Resources.RenderMaterial_Plaster_24x24;

    #endregion


    #region Constructors

    public Component_PlasterMaterial() : base
      (
        "Plaster Material",
        "Plaster Material",
        "Plaster Material",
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

      // Failing to read the material or the name stops the solve, while the colour read leaves
      // null when no colour is supplied.
      if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderMaterial material))
        return;

      if (!TryGetData(DA, inputs[i++].Param.Name, out string name))
        return;

      TryGetData(DA, inputs[i++].Param.Name, out Color? color);


      bool valid = material != null || name != null;
      // Validation runs only when more than one input is shown. Without a material or a name, name
      // is null, so the warning below fires and nothing is output.
      if (Params.Input.Count > 1)
      {
        if (!valid)
        {
          if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
              "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
            return;
          }
        }

        // Names are checked against Rhino's component naming rules before any material is built.
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
          return;
        }
      }


      // An incoming material without a new name or colour skips the rebuild and is output as it
      // is.
      if (AnyHasValue(name, color))
      {
        var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();

        if (name != null)
          attributes.Name = name;

        // Missing content gets a new Plaster material. Content of another type is swapped for a
        // new Plaster material that copies the shared data through MatchData.
        if (attributes.RenderMaterial is null)
          attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PlasterMaterialType) as RenderMaterial;
        else if (attributes.RenderMaterial.TypeId != ContentUuids.PlasterMaterialType)
        {
          var newMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PlasterMaterialType) as RenderMaterial;
          newMaterial.MatchData(attributes.RenderMaterial);
          attributes.RenderMaterial = newMaterial;
        }

        if (color != null)
          attributes.RenderMaterial?.Fields?.Set("color", new Color4f(color.Value));

        material = attributes.ToModelData() as ModelRenderMaterial;
      }

      if (material != null)
      {
        int j = 0;

        // Only the Material output depends on valid, while the name and colour are read from
        // whatever material came through.
        TrySetData(DA, outputs[j++].Param.Name, () => valid ? material : null);
        TrySetData(DA, outputs[j++].Param.Name, () => material.Name);
        TrySetData(DA, outputs[j++].Param.Name, () => material.GetFieldValue<Color4f>("color", null)?.AsSystemColor());
      }
    }

    #endregion
  }
}
