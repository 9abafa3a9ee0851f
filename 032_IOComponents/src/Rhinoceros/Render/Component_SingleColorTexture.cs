/*
 * Builds or edits a Grasshopper render texture of the single color type from an optional existing
 * texture, a name, a colour slot and two switches. A static constructor fills the input and output
 * definition arrays once, and SolveInstance reads and writes by indexing them in that order. The
 * texture's attributes are renamed, converted to single color content if needed, and given the
 * colour slot plus the super sample and object colour fields. The attributes are then rebuilt as
 * model data, and each setting is read back from the result onto the outputs.
 */
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino.DocObjects;

using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// Creates a single color texture.
  /// </summary>
  public class Component_SingleColorTexture : ZuiComponent
  {
    #region Menus and Toolbar Icon

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

    public override System.Guid ComponentGuid => new System.Guid("{A8C9EC12-7762-44C9-8DC1-7B42C3EFF757}");

    protected override Bitmap Icon => Resources.RenderSingleColorTexture_24x24;

    #endregion

    /// <inheritdoc />
    public Component_SingleColorTexture()
      : base("Single Color Texture", "Single Color Texture",
        "Create a texture from a single color", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    #region Input and output
    /// <summary>
    /// Entries 0 to 4 are read as Texture, Name, Colour, Super Sample and Object Colour, so this
    /// order must match the reads in SolveInstance.
    /// </summary>
    static readonly ParamDefinition[] inputs;

    protected override ParamDefinition[] Inputs => inputs;

    static readonly ParamDefinition[] outputs;

    protected override ParamDefinition[] Outputs => outputs;

    #endregion

    static Component_SingleColorTexture()
    {
      inputs = new[]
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

        new ParamDefinition(new Param_ModelTextureSlot
        {
          Name = "Colour",
          NickName = "C",
          Description = "The colour of the texture",
          Optional = true
        }, ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean
        {
          Name = "Super Sample",
          NickName = "Ss",
          Description = "Super Sample",
          Optional = true,
        }, ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean
        {
          Name = "Object Colour",
          NickName = "Oc",
          Description = "Use object colour",
          Optional = true,
        }, ParamRelevance.Primary)
      };
      outputs = new[]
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
          Description = "Name",
        }, ParamRelevance.Primary),

        new ParamDefinition(new Param_ModelTextureSlot
        {
          Name = "Colour",
          NickName = "C",
          Description = "The colour of the texture",
        }, ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean
        {
          Name = "Super Sample",
          NickName = "Ss",
          Description = "Super Sample",
        }, ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean
        {
          Name = "Object Colour",
          NickName = "Oc",
          Description = "Use object colour",
        }, ParamRelevance.Primary),
      };
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var paramIndex = 0;
      // Goes through the Inputs property, which returns the same static array.
      if (!TryGetData(DA, Inputs[paramIndex++].Param.Name, out ModelRenderTexture texture))
        return;

      TryGetData(DA, Inputs[paramIndex++].Param.Name, out string inputName);
      TryGetData(DA, Inputs[paramIndex++].Param.Name, out ModelTextureSlot colour);
      // Nullable so an unconnected switch stays null and leaves the texture's existing field as it
      // is.
      TryGetData(DA, Inputs[paramIndex++].Param.Name, out bool? superSample);
      TryGetData(DA, Inputs[paramIndex++].Param.Name, out bool? useObjectColour);


      bool valid = texture != null || inputName != null;

      if (Params.Input.Count > 1)
      {
        // There is no path input here, so with no texture and no name this warning always stops
        // the solve.
        if (!valid &&  (string.IsNullOrEmpty(inputName) || Params.Input.Sum(x => x.VolatileDataCount) > 0)) // Or create a new texture
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
          return;
        }

        if (inputName != null && !ModelComponent.IsValidComponentName(inputName))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{inputName}' is not a valid texture name.");
          return;
        }
      }

      // When AnyHasValue rejects all four edit values, an incoming texture skips the editing block
      // and goes to the outputs unchanged.
      if (AnyHasValue(inputName, colour, superSample, useObjectColour))
      {
        var attribs = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (inputName != null)
          attribs.Name = inputName;

        // Ensures the content is single color: a new one is made when absent, and content of
        // another type is swapped for a new single color texture that first receives its data via
        // MatchData.
        if (attribs.RenderTexture == null)
          attribs.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.SingleColorTextureType) as RenderTexture;
        else if (attribs.RenderTexture.TypeId != ContentUuids.SingleColorTextureType)
        {
          var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.SingleColorTextureType) as RenderTexture;
          newTexture.MatchData(attribs.RenderTexture);
          attribs.RenderTexture = newTexture;
        }

        // The colour slot is written onto the child slot named 'color-one', the same name the
        // Colour output reads back.
        if (colour != null)
          colour.ApplyToChildSlot(attribs.RenderTexture, "color-one");

        // The null-conditional skips the write, with no message, when the texture exposes no
        // Fields collection.
        if (superSample != null)
          attribs.RenderTexture.Fields?.Set("super-sample", superSample.Value);

        if (useObjectColour != null)
          attribs.RenderTexture.Fields?.Set("use-object-color", useObjectColour.Value);

        texture = attribs.ToModelData() as ModelRenderTexture;
      }

      if (texture != null)
      {
        var outputIndex = 0;
        // The Texture output receives null when neither a texture nor a name came in; the other
        // outputs still read from the texture.
        TrySetData(DA, Outputs[outputIndex++].Param.Name, () => valid ? texture : null);
        TrySetData(DA, Outputs[outputIndex++].Param.Name, () => texture.Name);
        TrySetData(DA, Outputs[outputIndex++].Param.Name, () => texture.GetTextureSlot("color-one"));
        // Both switches are read back as plain bools from the fields written above, so the outputs
        // show the stored state rather than the inputs.
        TrySetData(DA, Outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA, Outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("use-object-color"));
      }
    }
  }
}
