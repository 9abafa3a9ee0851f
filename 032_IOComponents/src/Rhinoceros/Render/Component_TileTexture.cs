/*
 * A Grasshopper component that creates a procedural tile texture, or edits one passed in, then
 * reports the resulting texture's settings on outputs that mirror the inputs. SolveInstance reads
 * each input by name from the static input table and decides whether a texture may be created or
 * modified. It then copies the incoming attributes (or starts empty), forces the render content to
 * the tile texture type, writes only the supplied values into its fields and rebuilds the model
 * texture. The output block reads the same field keys back. GetTileType turns the stored tile-type
 * string into the enum that VariableParameterMaintenance also offers as named choices on the Tile
 * Geometry input.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// The component's inputs and outputs are declared in parallel static tables, and the outputs
  /// echo the inputs in the same order.
  /// </summary>
  public class Component_TileTexture : ZuiComponent
  {
    /// <summary>
    /// Hidden exposure keeps the component off the toolbar panels.
    /// </summary>
    public override GH_Exposure Exposure => GH_Exposure.hidden | GH_Exposure.septenary;
    public override Guid ComponentGuid => new Guid("{A7748053-3D87-41D2-8FB2-90F52387C0FF}");
    protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderTileTexture_24x24;

    public Component_TileTexture() : base("Tile Texture", "Tile Texture", "Create a procedural tile texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    /// <summary>
    /// Order matters here: SolveInstance walks this array with a running counter, so the indices it
    /// computes must line up with these entries. The Tile Geometry description is built from the
    /// enum's integer values, which list 0 through 4.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture{ Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 1", NickName = "C1", Description = "The first colour of the tile texture", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 2", NickName = "C2", Description = "The second colour of the tile texture", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Super Sample", NickName = "Ss", Description = "Super Sample", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Tile Geometry" , NickName = "Tg", Description = "Tile Geometry: \r\n" + $"{(int)TileType.RECTANGULAR_3D}) 3D-rectangular\r\n" + $"{(int)TileType.RECTANGULAR_2D}) 2D-rectangular\r\n" + $"{(int)TileType.HEXAGONAL_2D}) 2D-hexagonal\r\n" + $"{(int)TileType.TRIANGULAR_2D}) 2D-triangular\r\n" + $"{(int)TileType.OCTAGONAL_2D}) 2D-octagonal", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Joint Width", NickName = "Jw", Description = "Joint Width UVW", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Phase Shift", NickName = "Ps", Description = "Phase Shift UVW", Optional = true }, ParamRelevance.Primary),
    };


    protected override ParamDefinition[] Outputs => outputs;
    /// <summary>
    /// These outputs are in the same order as the inputs, minus the Optional flag, so each output
    /// reports back the value its matching input sets.
    /// </summary>
    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture { Name = "Texture", NickName = "T", Description = "Texture" }),
      new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "Name" }),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 1", NickName = "C1", Description = "The first colour of the tile texture" }),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 2", NickName = "C2", Description = "The second colour of the tile texture" }),
      new ParamDefinition(new Param_Boolean { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours" }),
      new ParamDefinition(new Param_Boolean { Name = "Super Sample", NickName = "Ss", Description = "Super Sample" }),
      new ParamDefinition(new Param_Integer { Name = "Tile Geometry" , NickName = "Tg", Description = "Tile Geometry: \r\n" + $"{(int)TileType.RECTANGULAR_3D}) 3D-rectangular\r\n" + $"{(int)TileType.RECTANGULAR_2D}) 2D-rectangular\r\n" + $"{(int)TileType.HEXAGONAL_2D}) 2D-hexagonal\r\n" + $"{(int)TileType.TRIANGULAR_2D}) 2D-triangular\r\n" + $"{(int)TileType.OCTAGONAL_2D}) 2D-octagonal" }),
      new ParamDefinition(new Param_Vector { Name = "Joint Width", NickName = "Jw", Description = "Joint Width UVW" }),
      new ParamDefinition(new Param_Vector { Name = "Phase Shift", NickName = "Ps", Description = "Phase Shift UVW" })
    };

    /// <summary>
    /// These are the integer codes for the Tile Geometry parameter. They are mapped to and from
    /// render field strings in SolveInstance and GetTileType, so adding a member needs both
    /// switches and the named values updated.
    /// </summary>
    private enum TileType
    {
      RECTANGULAR_3D,
      RECTANGULAR_2D,
      HEXAGONAL_2D,
      TRIANGULAR_2D,
      OCTAGONAL_2D
    }

    /// <summary>
    /// Attaches the enum names as named values to the Tile Geometry input, so a shape can be picked
    /// instead of typing 0 to 4. The parameter is looked up by name; IndexOfInputParam gives -1
    /// when it is absent, and then nothing is done. Clearing first keeps repeated calls from
    /// stacking duplicate entries.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      var typeParamIndex = Params.IndexOfInputParam("Tile Geometry");
      if (typeParamIndex >= 0)
      {
        if ((Params.Input[typeParamIndex] as Param_Integer) is Param_Integer p)
        {
          p.ClearNamedValues();
          p.AddNamedValue("3D-rectangular", (int)TileType.RECTANGULAR_3D);
          p.AddNamedValue("2D-rectangular", (int)TileType.RECTANGULAR_2D);
          p.AddNamedValue("2D-hexagonal", (int)TileType.HEXAGONAL_2D);
          p.AddNamedValue("2D-triangular", (int)TileType.TRIANGULAR_2D);
          p.AddNamedValue("2D-octagonal", (int)TileType.OCTAGONAL_2D);
        }
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each input is read by the parameter name taken from the static table. The counter advances
      // in declaration order, so reordering the table without reordering these reads would fetch
      // the wrong values.
      var inputCounter = 0;
      var i_itex = inputCounter++;
      // This is the only read whose failure ends the solve; the other results are checked for null
      // or HasValue further down.
      if (!TryGetData(DA, inputs[i_itex].Param.Name, out ModelRenderTexture itex)) return;

      var i_name = inputCounter++;
      TryGetData(DA, inputs[i_name].Param.Name, out string name);

      var i_c1 = inputCounter++;
      TryGetData(DA, inputs[i_c1].Param.Name, out ModelTextureSlot color_one);

      var i_c2 = inputCounter++;
      TryGetData(DA, inputs[i_c2].Param.Name, out ModelTextureSlot color_two);

      var i_sc = inputCounter++;
      TryGetData(DA, inputs[i_sc].Param.Name, out bool? swap);

      var i_ss = inputCounter++;
      TryGetData(DA, inputs[i_ss].Param.Name, out bool? super_sample);

      var i_tg = inputCounter++;
      TryGetData(DA, inputs[i_tg].Param.Name, out TileType? tileType);

      var i_jw = inputCounter++;
      TryGetData(DA, inputs[i_jw].Param.Name, out Vector3d? jw);

      var i_ps = inputCounter++;
      TryGetData(DA, inputs[i_ps].Param.Name, out Vector3d? ps);


      // A texture object and a string can only be the same reference when both are null, so valid
      // is false exactly when neither a texture nor a name came in. It also decides whether the
      // Texture output is filled.
      bool valid = (object)itex != name;

      var inputCount = Params.Input.Count;
      // These checks run only when more than the Texture input is present.
      if (inputCount > 1)
      {
        if (!valid)
        {
          // if we didn't modify the existing texture and 'Name' or other inputs are used, then we want a new texture created
          if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
          {
            // Here name is null, so the empty-name test holds and the solve stops with a warning
            // rather than building an unnamed texture.
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
            return;
          }
        }

        // if we are creating/updating, verify the name is valid
        if (null != name && !ModelComponent.IsValidComponentName(name))
        {
          // This check runs only for a non-null name; an invalid one stops the solve before any
          // texture is built.
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // update/construct texture
      if (AnyHasValue(name, color_one, color_two, super_sample, swap, tileType, jw, ps))
      {
        // Starting from the incoming texture's attributes keeps its existing settings, and only
        // the values supplied below overwrite them. With no texture, empty attributes are used.
        var attributes = itex?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        if (name != null) attributes.Name = name;

        // make sure that the render content we will use is the correct type
        if(null == attributes.RenderTexture)
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.TileTextureType) as RenderTexture;
        else if (ContentUuids.TileTextureType != attributes.RenderTexture.TypeId)
        {
          // A texture of another kind is replaced by new tile texture content, with MatchData
          // first copying over the matching data of the old content.
          var content = RenderContentType.NewContentFromTypeId(ContentUuids.TileTextureType) as RenderTexture;
          content.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = content;
        }

        // Colours are written onto the named child slots of the tile content; the same keys are
        // read back for the C1 and C2 outputs.
        if (null != color_one) color_one.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
        if (null != color_two) color_two.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);

        // The null-conditional on Fields skips the flag if the content exposes no field
        // collection.
        if (swap.HasValue) attributes.RenderTexture.Fields?.Set("swap-colors", swap.Value);
        if (super_sample.HasValue) attributes.RenderTexture.Fields?.Set("super-sample", super_sample.Value);

        if (tileType.HasValue && tileType.HasValue)
        {
          // The string written for each shape must match GetTileType's cases exactly, including
          // the underscores in the hexagonal and octagonal keys. Integers outside 0 to 4 match no
          // case and leave the tile type as it was.
          switch (tileType.GetValueOrDefault())
          {
            case TileType.RECTANGULAR_3D:
              attributes.RenderTexture.Fields.Set("tile-type", "3d-rectangular");
              break;
            case TileType.RECTANGULAR_2D:
              attributes.RenderTexture.Fields.Set("tile-type", "2d-rectangular");
              break;
            case TileType.HEXAGONAL_2D:
              attributes.RenderTexture.Fields.Set("tile-type", "2d_hexagonal");
              break;
            case TileType.TRIANGULAR_2D:
              attributes.RenderTexture.Fields.Set("tile-type", "2d-triangular");
              break;
            case TileType.OCTAGONAL_2D:
              attributes.RenderTexture.Fields.Set("tile-type", "2d_octagonal");
              break;
          }
        }

        if (jw != null)
        {
          // Joint width is split per axis; for example, (0.1, 0.2, 0) sets width-x to 0.1, width-y
          // to 0.2 and width-z to 0.
          attributes.RenderTexture.Fields.Set("width-x", jw.Value.X);
          attributes.RenderTexture.Fields.Set("width-y", jw.Value.Y);
          attributes.RenderTexture.Fields.Set("width-z", jw.Value.Z);
        }

        if (ps != null)
        {
          attributes.RenderTexture.Fields.Set("phase-x", ps.Value.X);
          attributes.RenderTexture.Fields.Set("phase-y", ps.Value.Y);
          attributes.RenderTexture.Fields.Set("phase-z", ps.Value.Z);
        }

        // The edited attributes become a new model texture, which replaces itex for the outputs.
        itex = attributes.ToModelData() as ModelRenderTexture;
      }

      // fill outputs
      if (null != itex)
      {
        var outputCounter = 0;

        // The Texture output is left null when valid is false, while the other outputs still
        // report the resulting settings.
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => valid ? itex : null);
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => itex.Name);
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => itex.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => itex.GetTextureSlot("color-two"));
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => itex.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => itex.GetFieldValue<bool>("super-sample"));
        // The tile type is stored as a string field and is converted back to the enum before
        // output.
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => GetTileType(itex.GetFieldValue<string>("tile-type")));
        // The three per-axis fields are recombined into one vector, mirroring how the Joint Width
        // input was split.
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => new Vector3d(itex.GetFieldValue<double>("width-x").Value, itex.GetFieldValue<double>("width-y").Value, itex.GetFieldValue<double>("width-z").Value));
        TrySetData(DA, outputs[outputCounter++].Param.Name, () => new Vector3d(itex.GetFieldValue<double>("phase-x").Value, itex.GetFieldValue<double>("phase-y").Value, itex.GetFieldValue<double>("phase-z").Value));
      }
    }

    /// <summary>
    /// This is the reverse of the switch in SolveInstance. Unknown strings, and null, fall to the
    /// default and report 3D-rectangular.
    /// </summary>
    private TileType GetTileType(string tileType)
    {
      switch (tileType)
      {
        case "3d-rectangular":
          return TileType.RECTANGULAR_3D;
        case "2d-rectangular":
          return TileType.RECTANGULAR_2D;
        case "2d_hexagonal":
          return TileType.HEXAGONAL_2D;
        case "2d-triangular":
          return TileType.TRIANGULAR_2D;
        case "2d_octagonal":
          return TileType.OCTAGONAL_2D;

        default:
          return TileType.RECTANGULAR_3D;
      }
    }
  }
}
