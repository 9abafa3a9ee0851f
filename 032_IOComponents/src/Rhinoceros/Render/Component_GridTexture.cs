/*
 * Grasshopper component that creates or edits a grid-pattern render texture. SolveInstance reads
 * each optional input by the name at the next position in the inputs table and checks that a
 * Texture or a Name was given. When any value other than Texture is present, it takes attributes
 * from the source texture or starts from empty ones, and makes sure the render texture is of the
 * grid type, creating or converting one as needed. It then writes the colour slots and fields and
 * rebuilds the model data. The outputs are read back from the resulting texture, so they show the
 * stored (clamped) values rather than the raw inputs.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// The inputs and outputs tables list the same eight parameters in the same order, and
  /// SolveInstance walks both tables with running indices.
  /// </summary>
  public class Component_GridTexture : ZuiComponent
  {
    #region overrides

    // SOURCES
    static readonly ParamDefinition[] inputs = new []
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture",
        Optional = true
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_String()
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
        Description = "The first colour of the grid texture",
        Optional = true,
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the grid texture",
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
        Name = "Cells",
        NickName = "C",
        Description = "Number of cells in the grid",
        Optional = true,
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Font Thickeness",
        NickName = "Ft",
        Description = "Font Thickeness",
        Optional = true,
      }, ParamRelevance.Primary)
    };

    // RESULTS
    static readonly ParamDefinition[] outputs = new []
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture"
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_String()
      {
        Name = "Name",
        NickName = "N",
        Description = "Name"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot()
      {
        Name = "Colour 1",
        NickName = "C1",
        Description = "The first colour of the grid texture",
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot()
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the grid texture",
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
        Name = "Cells",
        NickName = "C",
        Description = "Number of cells in the grid",
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Font Thickeness",
        NickName = "Ft",
        Description = "Font Thickeness",
      }, ParamRelevance.Primary)
    };

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("{a0bd7fd9-b461-48ac-b282-9b93a6eaf35c}");

    #endregion

    protected override Bitmap Icon => Resources.RenderGridTexture_24x24;

    public Component_GridTexture() : base( "Grid Texture", "Grid Texture", "Create a grid pattern texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance( IGH_DataAccess DA )
    {
      // INPUTS
      int inputIndex = 0;
      ModelRenderTexture srcRenderTexture;
      // A false result for the Texture input ends the solve before any output is set.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out srcRenderTexture)) return;

      string name;
      // inputIndex must advance in the same order as the inputs array, because each name lookup is
      // paired with a typed out variable; reordering one without the other would read data of the
      // wrong type.
      TryGetData(DA, inputs[inputIndex++].Param.Name, out name);

      ModelTextureSlot slot1;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out slot1);

      ModelTextureSlot slot2;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out slot2);

      bool? swapColours;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out swapColours);

      bool? superSample;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out superSample);

      int? cells;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out cells);

      double? fontThickeness;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out fontThickeness);

      // VALIDATION
      bool valid = ((object)srcRenderTexture != name);
      // valid is false only when both Texture and Name are null, since a texture and a string can
      // be reference-equal only as null. These checks run only when the component shows more than
      // the Texture input.
      if (base.Params.Input.Count > 1)
      {
        // The warning is raised only if some input actually carries data, so an untouched
        // component stays silent.
        if (!valid && base.Params.Input.Sum(x => x.VolatileDataCount) > 0)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one." );
          return;
        }
        // A null name is allowed here because an existing Texture may be edited without renaming
        // it.
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage( GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name." );
          return;
        }
      }

      // CREATE / UPDATE THE RENDER TEXTURE
      if ( AnyHasValue( name, slot1, slot2, superSample, swapColours, cells, fontThickeness ) )
      {
        // srcRenderTexture is not among the values passed to AnyHasValue, so a lone Texture input
        // skips this block and passes through unchanged. Attributes come from the source texture
        // when present, otherwise from a fresh instance.
        var attributes = srcRenderTexture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        if (name != null)
        {
          attributes.Name = name;
        }
        //// Create a new render texture if none exists.
        if (attributes.RenderTexture == null)
        {
          // With no source texture, a new grid texture is built from its content type id.
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.GridTextureType) as RenderTexture;
        }
        //// If the 'input' render texture is NOT a gridTexture, copy attributes into a new instance.
        else if (attributes.RenderTexture.TypeId != ContentUuids.GridTextureType)
        {
          // A texture of another type is replaced by a new grid texture. MatchData copies the old
          // texture's matching data into it, so shared settings carry over.
          var converted = RenderContentType.NewContentFromTypeId(ContentUuids.GridTextureType) as RenderTexture;
          converted.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = converted;
        }

        //// ... and apply our values.
        if (slot1 != null) slot1.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
        if (slot2 != null) slot2.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);
        if (superSample.HasValue)
        {
          attributes.RenderTexture.Fields.Set("super-sample", superSample.Value);
        }
        if (swapColours.HasValue)
        {
          attributes.RenderTexture.Fields.Set("swap-colors", swapColours.Value);
        }
        if (cells.HasValue)
        {
          // Cells is clamped to 0..360, so an input of 500 is stored as 360 and -3 as 0.
          attributes.RenderTexture.Fields.Set("cells", RhinoMath.Clamp(cells.Value, 0, 360));
        }
        if (fontThickeness.HasValue)
        {
          // Font thickness is clamped to 0..1, so 1.5 is stored as 1.0.
          attributes.RenderTexture.Fields.Set("font-thickness", RhinoMath.Clamp(fontThickeness.Value, 0.0, 1.0));
        }

        //// ... then create the new ModelRenderTexture with the modified values.
        srcRenderTexture = attributes.ToModelData() as ModelRenderTexture;
      }

      // OUTPUTS
      if ( srcRenderTexture != null )
      {
        // i walks the outputs table in the same order as the inputs.
        int i = 0;
        // The Texture output is left empty when neither Texture nor Name was supplied, while the
        // other outputs still read from srcRenderTexture.
        TrySetData( DA, outputs[i++].Param.Name, () => !valid ? null : srcRenderTexture );
        TrySetData( DA, outputs[i++].Param.Name, () => srcRenderTexture.Name );
        // Values are read back from the texture rather than echoed from the inputs, so a Cells
        // input of 500 appears here as 360.
        TrySetData(DA, outputs[i++].Param.Name, () => srcRenderTexture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[i++].Param.Name, () => srcRenderTexture.GetTextureSlot("color-two"));
        TrySetData(DA, outputs[i++].Param.Name, () => srcRenderTexture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[i++].Param.Name, () => srcRenderTexture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA, outputs[i++].Param.Name, () => srcRenderTexture.GetFieldValue<int>("cells"));
        TrySetData(DA, outputs[i++].Param.Name, () => srcRenderTexture.GetFieldValue<double>("font-thickness"));
      }
    }
  }
}
