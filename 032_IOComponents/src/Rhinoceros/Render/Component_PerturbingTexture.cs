/*
 * Builds or edits a perturbing render texture. It reads an optional existing texture plus a name,
 * source, perturb texture and amount, merges any supplied values into that texture's attributes,
 * and outputs the result with its name, child textures and amount. SolveInstance walks the input
 * and output tables by a running index, so the order of each table must match the order of its
 * reads and writes. If no value besides the texture is supplied, the texture is not rebuilt and
 * only its parts are read back out.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino;
using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_PerturbingTexture : ZuiComponent
  {
    /// <summary>
    /// Table order is the read order in SolveInstance; index 0 is the binding texture and indices 1
    /// to 4 are the editable parts.
    /// </summary>
    readonly static ParamDefinition[] inputs =
    {
      new ParamDefinition
      (
        // 0
        new Param_ModelRenderTexture()
        {
          Name = "Texture", NickName = "T",
          Description = "Perturbing texture",
          Optional = true,
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        // 1
        new Param_String()
        {
          Name = "Name", NickName = "N",
          Description = "Name",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        // 2
        new Param_ModelRenderTexture()
        {
          Name = "Source", NickName = "S",
          Description = "The source texture",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        // 3
        new Param_ModelRenderTexture()
        {
          Name = "Perturb", NickName = "P",
          Description = "Texture used to perturb the source texture",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        // 4
        new Param_Number()
        {
          Name = "Amount", NickName = "A",
          Description = "Amount to perturb the source texture  [0.0..∞)",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
    };

    /// <summary>
    /// Mirrors the inputs so each part read in can be read back out at the same index.
    /// </summary>
    readonly static ParamDefinition[] outputs =
    {
      new ParamDefinition
      (
        // 0
        new Param_ModelRenderTexture()
        {
          Name = "Texture", NickName = "T",
          Description = "Perturbing texture",
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        // 1
        new Param_String()
        {
          Name = "Name", NickName = "N",
          Description = "Name",
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        // 2
        new Param_ModelRenderTexture()
        {
          Name = "Source", NickName = "S",
          Description = "The source texture",
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        // 3
        new Param_ModelRenderTexture()
        {
          Name = "Perturb", NickName = "P",
          Description = "Texture used to perturb the source texture",
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        // 4
        new Param_Number()
        {
          Name = "Amount", NickName = "A",
          Description = "Amount to perturb the source texture [0.0..∞)",
        },
        ParamRelevance.Primary
      ),
    };

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
    protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderPerturbingTexture_24x24;
    public override Guid ComponentGuid => new Guid("{57890cb2-f93a-42b6-8779-63fd36cbceb0}");

    public Component_PerturbingTexture()
      : base("Perturbing Texture", "Perturbing Texture", "Use a texture to perturb a different texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Running index into inputs; each read advances it, so the five reads must stay in table
      // order.
      int I = 0;

      // Only a failed read of the binding texture stops the solve; the other inputs are read
      // without checking success.
      if (!TryGetData(DA, inputs[I++].Param.Name, out ModelRenderTexture texture))
        return;

      TryGetData(DA, inputs[I++].Param.Name, out string name);
      TryGetData(DA, inputs[I++].Param.Name, out ModelRenderTexture source);
      TryGetData(DA, inputs[I++].Param.Name, out ModelRenderTexture perturb);
      TryGetData(DA, inputs[I++].Param.Name, out double? amount);

      // A texture and a string can only be the same reference when both are null, so valid is
      // false only when neither a texture nor a name was given.
      var valid = !ReferenceEquals(texture, name);
      // The name checks apply only when more than the binding input is present.
      if (Params.Input.Count > 1)
      {
        // With no texture and no name there is nothing to edit and nothing to name a new texture
        // with, so the solve stops with a warning.
        if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
          return;
        }

        // A null name skips this check, but a name that fails IsValidComponentName is rejected.
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // The texture is rebuilt only when at least one editable part has a value.
      if (AnyHasValue(name, perturb, source, amount))
      {
        var src = source?.ToRenderTexture(null);
        var pb = perturb?.ToRenderTexture(null);

        // Edits start from the incoming texture's attributes, or from empty attributes when there
        // is no texture, which creates a new one.
        var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (name != null)
          attributes.Name = name;

        // A missing render texture is replaced with a new perturbing texture.
        if (attributes.RenderTexture == null)
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.PerturbingTextureType) as RenderTexture;
        else if (attributes.RenderTexture.TypeId != ContentUuids.PerturbingTextureType)
        {
          // An existing texture of a different type is swapped for a perturbing texture that takes
          // over its matching data through MatchData.
          var tex = RenderContentType.NewContentFromTypeId(ContentUuids.PerturbingTextureType) as RenderTexture;
          tex.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = tex;
        }

        if (src != null)
          attributes.RenderTexture.SetChild(src, "source");
        if (pb != null)
          attributes.RenderTexture.SetChild(pb, "perturb");
        // Negative amounts are clamped, so -0.5 is stored as 0.0, while 3.0 is kept as it is.
        if (amount != null)
          attributes.RenderTexture.Fields?.Set("amount", RhinoMath.Clamp(amount.Value, 0.0, double.MaxValue));

        // Turns the edited attributes back into model data, so the outputs below describe the
        // updated texture.
        texture = attributes.ToModelData() as ModelRenderTexture;
      }

      if (texture != null)
      {
        int output = 0;
        // The Texture output is set only when valid is true and is given null otherwise.
        TrySetData(DA, outputs[output++].Param.Name, () => valid ? texture : null);
        TrySetData(DA, outputs[output++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[output++].Param.Name, () => texture.GetChildTexture("source"));
        TrySetData(DA, outputs[output++].Param.Name, () => texture.GetChildTexture("perturb"));
        // Amount is read back from the texture's own field, so the output shows the clamped value
        // that was stored.
        TrySetData(DA, outputs[output++].Param.Name, () => texture.GetFieldValue<double>("amount", null));
      }
    }
  }
}
