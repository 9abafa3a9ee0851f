/*
 * Builds or edits an exposure render texture from Grasshopper inputs. SolveInstance reads the
 * inputs by name in the order of the inputs table and checks that either an existing texture or a
 * new name is given. It then copies the existing texture's attributes, or starts from empty ones,
 * and makes sure the content is of the exposure type. The third input becomes the content's child
 * texture, and the exposure and multiplier values are clamped before being stored. The result is
 * converted back to model data, and its stored values are read back into the outputs.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;
using System;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// Represents a component used to modify an existing texture's attributes.
  /// </summary>
  public class Component_ExposureTexture : ZuiComponent
  {
    #region Parameters

    /// <summary>
    /// Defines the inpur parameters used for this component.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture",
        Optional = true
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Source",
        NickName = "S",
        Description = "The source texture",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Exposure",
        NickName = "E",
        Description = "Exposure [0.0..127.0]",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Multiplier",
        NickName = "M",
        Description = "Multiplier [0.0..10.0]",
        Optional = true
      }, ParamRelevance.Primary)
    };


    /// <summary>
    /// Defines the output parameters used for this component.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture"
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Source",
        NickName = "S",
        Description = "The source texture"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Exposure",
        NickName = "E",
        Description = "Exposure [0.0..127.0]"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Multiplier",
        NickName = "M",
        Description = "Multiplier [0.0..10.0]"
      }, ParamRelevance.Primary)
    };
    
    #endregion

    public override sealed GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

    /// <summary>
    /// Grasshopper matches saved instances of the component by this GUID, so it has to stay the
    /// same.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{0D1B41DF-A179-4FC1-A72F-3E5073444921}");

    protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderExposureTexture_24x24;

    public Component_ExposureTexture()
      : base
      (
        "Exposure Texture",
        "Exposure Texture",
        "Modify the exposure settings of an existing texture",
        ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory
      ) { }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Starting at -1 makes each ++index yield 0, 1, 2 and so on, so every read follows the
      // inputs table; moving an entry there changes which variable it fills.
      int index = -1;

      // The first input is the texture whose attributes are edited; if this read fails, the solve
      // ends with no output set.
      if (!TryGetData(DA, inputs[++index].Param.Name, out ModelRenderTexture source))
        return;

      TryGetData(DA, inputs[++index].Param.Name, out string name);
      // The third input is not edited itself; it is converted to a Rhino render texture below and
      // plugged in as the child.
      TryGetData(DA, inputs[++index].Param.Name, out ModelRenderTexture texture);
      TryGetData(DA, inputs[++index].Param.Name, out double? exposure);
      TryGetData(DA, inputs[++index].Param.Name, out double? multiplier);

      // Comparing an object with a string is by reference, and a texture and a string are never
      // the same reference, so valid is false only when both the first input and the name are
      // null.
      bool valid = (object) source != name;

      var exposureTexture = default(ModelRenderTexture);

      // These checks run only when inputs beyond the binding one are shown on the component.
      if (Params.Input.Count > 1)
      {
        if (!valid)
        {
          // On this path name is null, so the first test holds and the warning is always raised.
          if
          (
            (string.IsNullOrEmpty(name))
            ||
            (Params.Input.Sum(x => x.VolatileDataCount) > 0)
          )
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Assign a '{inputs[1].Param.Name}' to create a new texture, or use the '{inputs[0].Param.Name}' input to modify an existing one.");
            return;
          }
        }

        // A given name must pass the model's component-name rule; otherwise the solve stops with
        // an error.
        if (name is object && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // The first input is not in this list, so a texture passed alone with nothing to change
      // leaves exposureTexture null and no output is set.
      if
      (
        AnyHasValue
        (
          name,
          texture,
          exposure,
          multiplier
        )
      )
      {
        // The texture is converted with no document passed.
        var rhinoTexture = texture?.ToRenderTexture(document: default);

        // Without a first input, editing starts from empty attributes, which yields a new texture.
        var attributes = source?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (name is object)
          attributes.Name = (ModelContentName)name;

        // Content of another type is replaced by a fresh exposure texture, and MatchData is called
        // with the old content before the swap.
        if (attributes.RenderTexture is null)
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.ExposureTextureType) as RenderTexture;
        else if (attributes.RenderTexture.TypeId != ContentUuids.ExposureTextureType)
        {
          var replacement = RenderContentType.NewContentFromTypeId(ContentUuids.ExposureTextureType) as RenderTexture;
          replacement.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = replacement;
        }

        if (rhinoTexture is object)
          attributes.RenderTexture.SetChild(rhinoTexture, "input-texture");

        // Values are clamped before they are stored: an exposure of 150 is stored as 127, and a
        // multiplier of -2 is stored as 0.
        if (exposure.HasValue)
          attributes.RenderTexture.Fields.Set("exposure", RhinoMath.Clamp(exposure.Value, 0.0, 127.0));

        if (multiplier.HasValue)
          attributes.RenderTexture.Fields.Set("multiplier", RhinoMath.Clamp(multiplier.Value, 0.0, 10.0));

        // If the conversion does not give a ModelRenderTexture, the as cast leaves exposureTexture
        // null and the outputs stay unset.
        exposureTexture = attributes.ToModelData() as ModelRenderTexture;
      }

      if (exposureTexture is object)
      {
        index = -1;

        // The texture output is null when valid is false. The other outputs are read back from the
        // built texture, so they show stored values, such as 127 rather than 150.
        TrySetData(DA, outputs[++index].Param.Name, () => !valid ? default : exposureTexture);
        TrySetData(DA, outputs[++index].Param.Name, () => exposureTexture.Name);
        TrySetData(DA, outputs[++index].Param.Name, () => exposureTexture.GetChildTexture("input-texture"));
        TrySetData(DA, outputs[++index].Param.Name, () => exposureTexture.GetFieldValue<double>("exposure"));
        TrySetData(DA, outputs[++index].Param.Name, () => exposureTexture.GetFieldValue<double>("multiplier"));
      }
    }
  }
}
