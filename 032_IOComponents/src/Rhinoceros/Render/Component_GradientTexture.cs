/*
 * Builds or edits a Rhino gradient render texture inside a Grasshopper component. SolveInstance
 * reads an optional existing texture and a set of optional edits, and turns the texture into its
 * attributes. It makes sure those attributes hold gradient texture content, writes each supplied
 * edit into a named field or child slot, and rebuilds the texture from the attributes. The inputs
 * and outputs arrays are read and written strictly in declared order, so the arrays and the index
 * walks in SolveInstance must stay in step. VariableParameterMaintenance keeps the Gradient Type
 * input's named values matching the GradientType enum.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino;
using Rhino.DocObjects;
using Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_GradientTexture : ZuiComponent
  {
    /// <summary>
    /// SolveInstance stores these numeric values in the gradient-type field, and the descriptions
    /// and named values show them too. SolveInstance clamps stored values to 0 through 6, so a
    /// member added after Spiral also needs that range widened.
    /// </summary>
    private enum GradientType
    {
      Linear = 0,
      Box = 1,
      Radial = 2,
      Tartan = 3,
      Sweep = 4,
      Pong = 5,
      Spiral = 6,
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.septenary | GH_Exposure.obscure; } }

    /// <summary>
    /// This GUID identifies the component in saved definitions, so it must stay constant.
    /// </summary>
    public override Guid ComponentGuid { get { return new Guid("{859834ab-3cee-4795-8ea2-623c040a42ea}"); } }

    protected override Bitmap Icon { get { return Properties.Resources.RenderGradientTexture_24x24; } }

    public Component_GradientTexture()
      : base("Gradient Texture", "Gradient Texture", "Create a gradient texture between two colors", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }
    
    /// <summary>
    /// SolveInstance fetches these entries by walking the array with a running index, so inserting
    /// or reordering one shifts which variable each value lands in. Every entry is optional, so the
    /// component can run with only a texture or with only edits.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture",
        Optional = true,
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 1",
        NickName = "C1",
        Description = "The first colour of the gradient texture",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the gradient texture",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Swap Colours",
        NickName = "Sc",
        Description = "Swap colours",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Super Sample",
        NickName = "Ss",
        Description = "Super Sample",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer
      {
        Name = "Gradient Type",
        NickName = "Gt",
        Description = $"Gradient Type: \r\n{GradientType.Linear:D}) Linear\r\n{GradientType.Box:D}) Box\r\n{GradientType.Radial:D}) Radial\r\n{GradientType.Tartan:D}) Tartan\r\n{GradientType.Sweep:D}) Sweep\r\n{GradientType.Pong:D}) Pong\r\n{GradientType.Spiral:D}) Spiral",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Flip Alternate",
        NickName = "Fa",
        Description = "Flip alternate gradients",
        Optional = true,
      }, ParamRelevance.Primary),
    };
    
    /// <summary>
    /// This array mirrors the inputs one for one. SolveInstance fills these outputs in this order
    /// with values read back from the final texture, not echoed from the inputs.
    /// </summary>
    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture",
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 1",
        NickName = "C1",
        Description = "The first colour of the gradient texture",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the gradient texture",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Swap Colours",
        NickName = "Sc",
        Description = "Swap colours",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Super Sample",
        NickName = "Ss",
        Description = "Super Sample",
      }, ParamRelevance.Primary),            
      new ParamDefinition(new Param_Integer
      {
        Name = "Gradient Type",
        NickName = "Gt",
        Description = $"Gradient Type: \r\n{GradientType.Linear:D}) Linear\r\n{GradientType.Box:D}) Box\r\n{GradientType.Radial:D}) Radial\r\n{GradientType.Tartan:D}) Tartan\r\n{GradientType.Sweep:D}) Sweep\r\n{GradientType.Pong:D}) Pong\r\n{GradientType.Spiral:D}) Spiral",
      }, ParamRelevance.Primary),   
      new ParamDefinition(new Param_Boolean
      {
        Name = "Flip Alternate",
        NickName = "Fa",
        Description = "Flip alternate gradients",
      }, ParamRelevance.Primary),
    };

    protected override ParamDefinition[] Inputs { get { return inputs; } }

    protected override ParamDefinition[] Outputs { get { return outputs; } }
    
    /// <summary>
    /// Finds the Gradient Type input by name, so nothing happens if that input is renamed, absent,
    /// or not an integer parameter.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      var index = Params.IndexOfInputParam("Gradient Type"); if (index < 0) return;
      if (!(Params.Input[index] is Param_Integer param)) return;

      // Clearing first stops repeated maintenance calls from stacking duplicate entries. Each
      // named value pairs a label with its enum number, for example Radial with 2.
      param.ClearNamedValues();
      param.AddNamedValue("Linear", (int)GradientType.Linear);
      param.AddNamedValue("Box", (int)GradientType.Box);
      param.AddNamedValue("Radial", (int)GradientType.Radial);
      param.AddNamedValue("Tartan", (int)GradientType.Tartan);
      param.AddNamedValue("Sweep", (int)GradientType.Sweep);
      param.AddNamedValue("Pong", (int)GradientType.Pong);
      param.AddNamedValue("Spiral", (int)GradientType.Spiral);
    }
    
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var paramIndex = 0;

      // When this fetch reports failure, the solve ends before any other input is read and no
      // outputs are set.
      if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out ModelRenderTexture texture))
        return;

      TryGetData(DA, inputs[paramIndex++].Param.Name, out string updateName);
      TryGetData(DA, inputs[paramIndex++].Param.Name, out ModelTextureSlot updateColorOne);
      TryGetData(DA, inputs[paramIndex++].Param.Name, out ModelTextureSlot updateColorTwo);
      TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? swapColors);
      TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? updateSuperSample);
      // The integer arrives as a nullable GradientType, and a C# enum can hold numbers outside its
      // declared members, which is why the value is clamped before storing.
      TryGetData(DA, inputs[paramIndex++].Param.Name, out GradientType? gradientType);
      TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? flipAlternate);

      // A ModelRenderTexture and a string can share a reference only when both are null, so isNew
      // is true exactly when neither a texture nor a name was given.
      var isNew = ReferenceEquals(texture, updateName);

      // The name checks below run only when inputs beyond Texture are present.
      if (Params.Input.Count > 1)
      {
        if (isNew)
        {
          // With no texture to modify and no name for a new one there is nothing to work on, so
          // the solve stops here with a warning.
          if (string.IsNullOrEmpty(updateName) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
            return;
          }
        }

        // A null name means the name stays unchanged, so only supplied names are validated, and an
        // invalid one ends the solve with an error before anything is built.
        if (updateName != null && !ModelComponent.IsValidComponentName(updateName))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{updateName}' is not a valid texture name.");
          return;
        }
      }

      if (AnyHasValue(updateName, updateColorOne, updateColorTwo, updateSuperSample, swapColors, gradientType, flipAlternate))
      {
        // Edits are applied to the texture in attributes form, and with no incoming texture a
        // fresh attributes object starts a new one. Example: an existing texture plus only C1
        // keeps the name and other fields from its attributes, and only color-one changes.
        var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (updateName != null)
        {
          attributes.Name = updateName;
        }
        // Missing content is created from the gradient type id. Content of another type is
        // replaced by new gradient content, which first takes over whatever MatchData copies from
        // the old content.
        if (attributes.RenderTexture == null)
        {
          attributes.RenderTexture = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.GradientTextureType) as Rhino.Render.RenderTexture;
        }
        else if (attributes.RenderTexture.TypeId != Rhino.Render.ContentUuids.GradientTextureType)
        {
          var newTexture = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.GradientTextureType) as Rhino.Render.RenderTexture;
          newTexture.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = newTexture;
        }
        if (updateColorOne != null)
        {
          // The slot value writes itself into the named child slot as a colour slot.
          updateColorOne.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
        }
        if (updateColorTwo != null)
        {
          updateColorTwo.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);
        }
        if (updateSuperSample != null)
        {
          // These field keys must match the keys the outputs read back below, or the outputs will
          // not reflect the edit.
          attributes.RenderTexture.Fields.Set("super-sample", updateSuperSample.Value);
        }
        if (swapColors != null)
        {
          attributes.RenderTexture.Fields.Set("swap-colors", swapColors.Value);
        }
        if (gradientType != null)
        {
          // Clamp example: 9 is stored as 6 (Spiral) and -2 as 0 (Linear), while values already in
          // 0 through 6 pass through unchanged.
          attributes.RenderTexture?.Fields.Set("gradient-type", RhinoMath.Clamp((int)gradientType.Value, 0, 6));
        }
        if (flipAlternate != null)
        {
          attributes.RenderTexture.Fields.Set("flip-alternate", flipAlternate.Value);
        }

        // If the rebuilt model data is not a ModelRenderTexture, the cast yields null and no
        // outputs are set.
        texture = attributes.ToModelData() as ModelRenderTexture;
      }

      if (texture != null)
      {
        var outputIndex = 0;
        // Each output is supplied as a lambda over the final texture. The Texture output gets null
        // when isNew. The remaining outputs read the stored slots and fields back by the same keys
        // written above, so they show the texture's actual state, including the clamped gradient
        // type.
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => isNew ? null : texture);
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetTextureSlot("color-two"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<int>("gradient-type"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("flip-alternate"));
      }
    }
  }
}
