/*
 * A Grasshopper component that either builds a new HDR environment texture or edits one passed in,
 * then reports the resulting settings back out. SolveInstance reads the eight inputs in the order
 * of the static inputs array. It stops with a warning or error when there is nothing to build from
 * or the name is rejected. Only when some editing input has a value does it rebuild the texture
 * from its attributes, converting other content types to the HDR type first. Projections are
 * integers on the canvas but are stored on the render content as lowercase hyphenated text.
 * ProjectionToText and TextToProjection convert between the two, and both stored projections are
 * checked before any output is set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_HDRTexture : ZuiComponent
  {
    /// <summary>
    /// Members take implicit values, from None = 0 up to Hemispherical = 9. The projection
    /// descriptions print them with the {0:D} format, so the input list reads 1) Planar, 2) Light
    /// probe … 7) Emap, 9) Hemispherical. It skips 8, which only the output list offers as Same as
    /// input. The member names also serve as the stored field text, so renaming a member changes
    /// what is written to and read from the texture.
    /// </summary>
    private enum ProjectionType
    {
      None,
      Planar,
      Light_Probe,
      Equirect,
      Cube_Map,
      Vertical_Cross_Cube_Map,
      Horizontal_Cross_Cube_Map,
      Emap,
      Same_As_Input,
      Hemispherical
    }

    /// <summary>
    /// SolveInstance reads these with a running index, so the order of its TryGet calls must match
    /// this array. The Azimuth and Altitude bounds line up with their described degree ranges as
    /// fractions of a full turn: 1.0 is 360 degrees and 0.25 is 90. Azimuth wraps onto 0..1, while
    /// Altitude clamps to -0.25..0.25.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture {
        Name = "Texture", NickName = "T", Description = "Texture", Optional = true,
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String {
        Name = "Name", NickName = "N", Description = "Name", Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_FilePath {
        Name = "File Path", NickName = "F", Description = "File Path",
        FileFilter = "All supported formats |*.hdr;*.hdri;*.exr|HDRi files (*.hdr, *.hdri)|*.hdr;*.hdri|OpenEXR files (*.exr)|*.exr|All files (*.*)|*.*",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number {
        Name = "Multiplier", NickName = "M", Description = "Multiplier", Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number {
        Name = "Azimuth", NickName = "Az", Description = string.Format(
          "The Azimuth angle. Azimuth is the compass angle from North.\r\n[0..+360]"),
        Optional = true,
        AngleParameter = true, UseDegrees = true,
        Minimum = 0.0, Maximum = 1.0, Validate = Param_Number.Validator.Wrap,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number {
        Name = "Altitude", NickName = "Al", Description = string.Format(
          "The Altitude angle. Altitude is the angle above the ground plane.\r\n[-90..+90]"),
        Optional = true,
        AngleParameter = true, UseDegrees = true,
        Minimum = -0.25, Maximum = 0.25, Validate = Param_Number.Validator.Clamp,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer {
        Name = "Input Projection", NickName = "Ip", Description = string.Format(
          "Original Projection:\r\n" +
          "{0:D}) Planar\r\n" +
          "{1:D}) Light probe\r\n" +
          "{2:D}) Equirectangular\r\n" +
          "{3:D}) Cube map\r\n" +
          "{4:D}) Vertical cross cube map\r\n" +
          "{5:D}) Horizontal cross cube map\r\n" +
          "{6:D}) Emap\r\n" +
          "{7:D}) Hemispherical\r\n",
          ProjectionType.Planar,
          ProjectionType.Light_Probe,
          ProjectionType.Equirect,
          ProjectionType.Cube_Map,
          ProjectionType.Vertical_Cross_Cube_Map,
          ProjectionType.Horizontal_Cross_Cube_Map,
          ProjectionType.Emap,
          ProjectionType.Hemispherical),
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer {
        Name = "Output Projection", NickName = "Op", Description = string.Format(
          "Output Projection:\r\n" +
          "{0:D}) Light probe\r\n" +
          "{1:D}) Equirectangular\r\n" +
          "{2:D}) Cube map\r\n" +
          "{3:D}) Vertical cross cube map\r\n" +
          "{4:D}) Horizontal cross cube map\r\n" +
          "{5:D}) Emap\r\n" +
          "{6:D}) Same as input\r\n" +
          "{7:D}) Hemispherical\r\n",
          ProjectionType.Light_Probe,
          ProjectionType.Equirect,
          ProjectionType.Cube_Map,
          ProjectionType.Vertical_Cross_Cube_Map,
          ProjectionType.Horizontal_Cross_Cube_Map,
          ProjectionType.Emap,
          ProjectionType.Same_As_Input,
          ProjectionType.Hemispherical),
        Optional = true,
      }, ParamRelevance.Primary),
    };

    /// <summary>
    /// Mirrors the inputs, except that File Path is plain text. The TrySet calls at the end of the
    /// solve fill these with a running index, so their order must match this array.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture {
        Name = "Texture", NickName = "T", Description = "Texture",
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String {
        Name = "Name", NickName = "N", Description = "Name",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String {
        Name = "File Path", NickName = "F", Description = "File Path",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number {
        Name = "Multiplier", NickName = "M", Description = "Multiplier",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number {
        Name = "Azimuth", NickName = "Az", Description = string.Format(
          "The Azimuth angle. Azimuth is the compass angle from North.\r\n[0..+360]"),
        AngleParameter = true, UseDegrees = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number {
        Name = "Altitude", NickName = "Al", Description = string.Format(
          "The Altitude angle. Altitude is the angle above the ground plane.\r\n[-90..+90]"),
        AngleParameter = true, UseDegrees = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer {
        Name = "Input Projection", NickName = "Ip", Description = string.Format(
          "Original Projection:\r\n" +
          "{0:D}) Planar\r\n" +
          "{1:D}) Light probe\r\n" +
          "{2:D}) Equirectangular\r\n" +
          "{3:D}) Cube map\r\n" +
          "{4:D}) Vertical cross cube map\r\n" +
          "{5:D}) Horizontal cross cube map\r\n" +
          "{6:D}) Emap\r\n" +
          "{7:D}) Hemispherical\r\n",
          ProjectionType.Planar,
          ProjectionType.Light_Probe,
          ProjectionType.Equirect,
          ProjectionType.Cube_Map,
          ProjectionType.Vertical_Cross_Cube_Map,
          ProjectionType.Horizontal_Cross_Cube_Map,
          ProjectionType.Emap,
          ProjectionType.Hemispherical)
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer {
        Name = "Output Projection", NickName = "Op", Description = string.Format(
          "Output Projection:\r\n" +
          "{0:D}) Light probe\r\n" +
          "{1:D}) Equirectangular\r\n" +
          "{2:D}) Cube map\r\n" +
          "{3:D}) Vertical cross cube map\r\n" +
          "{4:D}) Horizontal cross cube map\r\n" +
          "{5:D}) Emap\r\n" +
          "{6:D}) Same as input\r\n" +
          "{7:D}) Hemispherical\r\n",
          ProjectionType.Light_Probe,
          ProjectionType.Equirect,
          ProjectionType.Cube_Map,
          ProjectionType.Vertical_Cross_Cube_Map,
          ProjectionType.Horizontal_Cross_Cube_Map,
          ProjectionType.Emap,
          ProjectionType.Same_As_Input,
          ProjectionType.Hemispherical)
      }, ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.septenary | GH_Exposure.obscure; }
    }

    /// <summary>
    /// Identifies the component in saved definitions; changing it would keep existing documents
    /// from finding this component.
    /// </summary>
    public override Guid ComponentGuid
    {
      get { return new Guid("{0973c859-a1f5-4d09-8895-052d57458bb6}"); }
    }

    protected override System.Drawing.Bitmap Icon
    {
      get { return Properties.Resources.RenderHDRITexture_24x24; }
    }

    public Component_HDRTexture()
      : base(
        "High Dynamic Range Texture", "HDR Texture",
        "High Dynamic Range Texture",
        ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    protected override ParamDefinition[] Inputs
    {
      get { return inputs; }
    }

    protected override ParamDefinition[] Outputs
    {
      get { return outputs; }
    }

    /// <summary>
    /// Reads the inputs, validates them, optionally rebuilds the texture, then checks it and
    /// publishes it. Any early return leaves every output unset.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      // If reading the binding texture fails, the solve ends here.
      if (!TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Rhinoceros.Render.ModelRenderTexture texture)) return;
      TryGetData(DA, inputs[index++].Param.Name, out string name);
      TryGetData(DA, inputs[index++].Param.Name, out string filePath);
      TryGetData(DA, inputs[index++].Param.Name, out double? multiplier);
      TryGetRadians(DA, inputs[index++].Param.Name, out double? azimuth);
      TryGetRadians(DA, inputs[index++].Param.Name, out double? altitude);
      TryGetData(DA, inputs[index++].Param.Name, out ProjectionType? inputProjection);
      TryGetData(DA, inputs[index++].Param.Name, out ProjectionType? outputProjection);

      // A texture and a string can never be the same object, so this is false only when both
      // texture and name are null.
      var valid = !ReferenceEquals(texture, name);
      // This guard applies only when more than the texture input is shown.
      if (Params.Input.Count > 1)
      {
        // When valid is false, name is already null, so the test reduces to texture, name and file
        // path all missing. In that case there is nothing to create or edit.
        if (!valid && (string.IsNullOrEmpty(name) ||
          Params.Input.Sum(x => x.VolatileDataCount) > 0) &&
          filePath is null)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' or 'File Path' to create a new texture, or use the 'Texture' input to modify an existing one.");
          return;
        }
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // Editing happens only when at least one input besides Texture has a value. Otherwise the
      // incoming texture passes through unchanged.
      if (AnyHasValue(name, filePath, multiplier, azimuth, altitude, inputProjection, outputProjection))
      {
        // Starts from the incoming texture's attributes, or from fresh attributes when there is
        // none. Edits apply to this attribute set and become a new texture at the end of the
        // block.
        var attr = texture?.ToAttributes() ?? new Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes();
        if (name != null) attr.Name = name;

        // The fields set below need HDR texture content. Missing content is created, and content
        // of another type is replaced by a new HDR texture that MatchData fills from the old one.
        if (attr.RenderTexture is null)
        {
          attr.RenderTexture = Rhino.Render.RenderContentType.NewContentFromTypeId(ContentUuids.HDRTextureType) as RenderTexture;
        }
        else if (attr.RenderTexture.TypeId != ContentUuids.HDRTextureType)
        {
          var hdriTexture = Rhino.Render.RenderContentType.NewContentFromTypeId(ContentUuids.HDRTextureType) as RenderTexture;
          hdriTexture.MatchData(attr.RenderTexture);
          attr.RenderTexture = hdriTexture;
        }

        if (filePath != null)
        {
          // A missing file only warns, and its path is still assigned below. The extension check
          // runs only for files that exist, and a wrong extension stops the solve.
          if (!File.Exists(filePath))
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{filePath}' does not exist.");
          else
          {
            var isCorrectFormat = false;
            var supportedFormats = new List<string> { ".hdr", ".hdri", ".exr" };
            foreach (var format in supportedFormats)
            {
              // The comparison ignores case, so studio.EXR is accepted just like studio.exr.
              if (string.Equals(Path.GetExtension(filePath), format, StringComparison.OrdinalIgnoreCase))
              {
                isCorrectFormat = true;;
                break;
              }
            }
            if (!isCorrectFormat)
            {
              AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not the correct format.");
              return;
            }
          }

          attr.RenderTexture.Filename = filePath;

          // With no name yet, the file name is used: studio.hdr gives the texture name studio.
          if (string.IsNullOrEmpty(attr.Name))
            attr.Name = Path.GetFileNameWithoutExtension(filePath);
        }

        // Each field is written only when its input has a value. If Fields is null, the write is
        // skipped without a message. Azimuth and altitude are stored as TryGetRadians returned
        // them and are read back through TrySetRadians.
        if (multiplier.HasValue)
          attr.RenderTexture.Fields?.Set("multiplier", multiplier.Value);
        if (azimuth.HasValue)
          attr.RenderTexture.Fields?.Set("azimuth", azimuth.Value);
        if (altitude.HasValue)
          attr.RenderTexture.Fields?.Set("altitude", altitude.Value);
        // Projections are stored as text: Cube_Map becomes cube-map. A value that names no member
        // turns into its digits, so 42 becomes "42", which the check after this block rejects.
        if (inputProjection.HasValue)
          attr.RenderTexture.Fields?.Set("input-projection", ProjectionToText(inputProjection.Value));
        if (outputProjection.HasValue)
          attr.RenderTexture.Fields?.Set("output-projection", ProjectionToText(outputProjection.Value));

        // The edited attributes become a new texture, and valid is recomputed against that
        // texture's name, so it holds whenever a texture comes back.
        texture = attr.ToModelData() as Grasshopper.Rhinoceros.Render.ModelRenderTexture;
        valid = !ReferenceEquals(texture, texture.Name);
      }

      var allInputTypes = true;

      // Nothing is output when there is neither an incoming texture nor a built one.
      if (texture != null)
      {
        // The stored projection text is parsed back and checked against the enum. Missing fields
        // or unknown words give None, which is defined and passes. Enum.TryParse also accepts
        // digits, so text such as 42 parses to an undefined value and fails here. Only the first
        // failing check is reported.
        if (!Enum.IsDefined(typeof(ProjectionType), TextToProjection((texture.Attribs as Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes).RenderTexture.Fields?.GetField("input-projection")?.GetValue<string>())))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Input projection type is not valid");
          allInputTypes = false;
        }
        else if (!Enum.IsDefined(typeof(ProjectionType), TextToProjection((texture.Attribs as Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes).RenderTexture.Fields?.GetField("output-projection")?.GetValue<string>())))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Output projection type is not valid");
          allInputTypes = false;
        }

        if (!allInputTypes)
        {
          return;
        }

        // Outputs are set in the order of the outputs array and read from the finished texture
        // rather than from the inputs. This way, settings of an incoming texture that were not
        // edited still show.
        index = 0;
        var renderTexture = (texture?.Attribs as Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes)?.RenderTexture;
        TrySetData(DA, outputs[index++].Param.Name, () => valid ? texture : null);
        TrySetData(DA, outputs[index++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[index++].Param.Name, () => renderTexture.Filename);
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<double>("multiplier", null));
        TrySetRadians(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<double>("azimuth", null));
        TrySetRadians(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<double>("altitude", null));
        // The stored text becomes the enum again: equirect yields Equirect, which shows as 3 on
        // the integer output.
        TrySetData(DA, outputs[index++].Param.Name, () => TextToProjection(texture.GetFieldValue<string>("input-projection", null)));
        TrySetData(DA, outputs[index++].Param.Name, () => TextToProjection(texture.GetFieldValue<string>("output-projection", null)));
      }
    }

    /// <summary>
    /// Swaps hyphens for underscores and parses case-insensitively, so light-probe gives
    /// Light_Probe. Null or unknown text gives None.
    /// </summary>
    private ProjectionType TextToProjection(string text)
    {
      if (!Enum.TryParse(text?.Replace("-", "_"), true, out ProjectionType projection))
        projection = ProjectionType.None;
      return projection;
    }

    /// <summary>
    /// The reverse of TextToProjection: Vertical_Cross_Cube_Map becomes vertical-cross-cube-map.
    /// </summary>
    private string ProjectionToText(ProjectionType projection)
    {
      return projection.ToString().ToLower().Replace("_", "-");
    }
  }
}
