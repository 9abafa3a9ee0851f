/*
 * Adjusts the local texture mapping stored on a Rhino render texture, inside a Grasshopper
 * component. VariableParameterMaintenance attaches named choices to the three integer mode inputs.
 * SolveInstance reads the texture plus up to fourteen optional mapping settings, writes each
 * supplied setting into the texture's fields by key, and rebuilds the texture from the edited
 * attributes. Settings left empty keep the texture's current values, so the component also reads a
 * texture's mapping unchanged. After checking the projection and environment-mapping modes, it
 * outputs the resulting texture and its mapping fields in the same order as the inputs, with
 * rotations stored in degrees and converted per parameter.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.Geometry;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// IO Texture Mapping Adjustment
  /// </summary>
  public class Component_TextureMappingLocalAdjustment : ZuiComponent
  {
    #region params
    /// <summary>
    /// Input definitions, in the order SolveInstance reads them through a running index. Inserting,
    /// removing or reordering an entry shifts every later read onto the wrong parameter unless
    /// SolveInstance is changed to match. Only the texture is required; each other input may stay
    /// empty and then leaves its field on the texture untouched. The mode descriptions print each
    /// enum member with the D format, so the number shown next to a label is the integer the input
    /// expects.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[15] {
      new ParamDefinition(new Param_ModelRenderTexture { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
      new ParamDefinition(new Param_Boolean { Name = "Repeat Locked", NickName = "Rl", Description = "Repeat Locked", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Repeat", NickName = "R", Description = "Repeat the texture in UVW directions", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Size", NickName = "S", Description = "Size of the texture in XYZ directions (model units)", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Offset Locked", NickName = "Ol", Description = "Offset Locked", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Offset", NickName = "O", Description = "Offset the texture in UVW directions", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Projection", NickName = "P", Description = $"Projection Mode:\r\n{TextureProjectionMode.MappingChannel:D}) Mapping Channel\r\n{TextureProjectionMode.View:D}) View\r\n{TextureProjectionMode.OcsWcs:D}) WCS/OCS\r\n{TextureProjectionMode.EnvironmentMap:D}) Environment Map\r\n{TextureProjectionMode.OcsWcsBox:D}) WCS/OCS (box style)\r\n{TextureProjectionMode.Screen:D}) Screen\r\n", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Mapping Channel", NickName = "Mc", Description = "Mapping Channel", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Env. Mapping Mode", NickName = "E", Description = $"Environment Mapping Mode:\r\n{TextureEnvironmentMappingMode.None:D}) Automatic\r\n{TextureEnvironmentMappingMode.Spherical:D}) Spherical\r\n{TextureEnvironmentMappingMode.EnvironmentMap:D}) Environment Map\r\n{TextureEnvironmentMappingMode.Box:D}) Box\r\n{TextureEnvironmentMappingMode.LightProbe:D}) Light Probe\r\n{TextureEnvironmentMappingMode.Cube:D}) Cube\r\n{TextureEnvironmentMappingMode.VerticalCrossCube:D}) Vertical Cross Cube\r\n{TextureEnvironmentMappingMode.HorizontalCrossCube:D}) Horizontal Cross Cube\r\n{TextureEnvironmentMappingMode.Hemispherical:D}) Hemispherical\r\n", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Wrap Type", NickName = "Wt", Description = $"Wrap Type:\r\n{TextureWrapType.Clamped:D}) Clamped\r\n{TextureWrapType.Repeating:D}) Repeating\r\n", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Rotation U", NickName = "Ru", Description = "Rotation U", Optional = true, AngleParameter = true, UseDegrees = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number { Name = "Rotation V", NickName = "Rv", Description = "Rotation V", Optional = true, AngleParameter = true, UseDegrees = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number { Name = "Rotation W", NickName = "Rw", Description = "Rotation W", Optional = true, AngleParameter = true, UseDegrees = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Preview Local", NickName = "Pl", Description = "Preview Local Mapping", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Preview 3D", NickName = "P3D", Description = "Preview in 3D", Optional = true }, ParamRelevance.Secondary),
    };

    /// <summary>
    /// Output definitions, mirroring the inputs one for one in name and order, because
    /// SolveInstance fills them with a running index in the same sequence. They omit the Optional
    /// flag, and the three rotation outputs keep their own UseDegrees setting, which SolveInstance
    /// checks separately from the matching inputs.
    /// </summary>
    static readonly ParamDefinition[] outputs = new ParamDefinition[15] {
      new ParamDefinition(new Param_ModelRenderTexture { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
      new ParamDefinition(new Param_Boolean { Name = "Repeat Locked", NickName = "Rl", Description = "Repeat Locked" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Repeat", NickName = "R", Description = "Repeat the texture in UVW directions" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Size", NickName = "S", Description = "Size of the texture in XYZ directions (model units)" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Offset Locked", NickName = "Ol", Description = "Offset Locked" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Vector { Name = "Offset", NickName = "O", Description = "Offset the texture in UVW directions" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Projection", NickName = "P", Description = $"Projection Mode:\r\n{TextureProjectionMode.MappingChannel:D}) Mapping Channel\r\n{TextureProjectionMode.View:D}) View\r\n{TextureProjectionMode.OcsWcs:D}) WCS/OCS\r\n{TextureProjectionMode.EnvironmentMap:D}) Environment Map\r\n{TextureProjectionMode.OcsWcsBox:D}) WCS/OCS (box style)\r\n{TextureProjectionMode.Screen:D}) Screen\r\n" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Mapping Channel", NickName = "Mc", Description = "Mapping Channel" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Env. Mapping Mode", NickName = "E", Description = $"Environment Mapping Mode:\r\n{TextureEnvironmentMappingMode.None:D}) Automatic\r\n{TextureEnvironmentMappingMode.Spherical:D}) Spherical\r\n{TextureEnvironmentMappingMode.EnvironmentMap:D}) Environment Map\r\n{TextureEnvironmentMappingMode.Box:D}) Box\r\n{TextureEnvironmentMappingMode.LightProbe:D}) Light Probe\r\n{TextureEnvironmentMappingMode.Cube:D}) Cube\r\n{TextureEnvironmentMappingMode.VerticalCrossCube:D}) Vertical Cross Cube\r\n{TextureEnvironmentMappingMode.HorizontalCrossCube:D}) Horizontal Cross Cube\r\n{TextureEnvironmentMappingMode.Hemispherical:D}) Hemispherical\r\n" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer { Name = "Wrap Type", NickName = "Wt", Description = $"Wrap Type:\r\n{TextureWrapType.Clamped:D}) Clamped\r\n{TextureWrapType.Repeating:D}) Repeating\r\n" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Rotation U", NickName = "Ru", Description = "Rotation U", AngleParameter = true, UseDegrees = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number { Name = "Rotation V", NickName = "Rv", Description = "Rotation V", AngleParameter = true, UseDegrees = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number { Name = "Rotation W", NickName = "Rw", Description = "Rotation W", AngleParameter = true, UseDegrees = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Preview Local", NickName = "Pl", Description = "Preview Local Mapping" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Preview 3D", NickName = "P3D", Description = "Preview in 3D" }, ParamRelevance.Secondary),
    };
    #endregion

    /// <inheritdoc/>
    public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

    /// <inheritdoc/>
    public override Guid ComponentGuid => new Guid("{ea944eac-3f50-46a5-bbd3-f0d158d644d5}");

    /// <inheritdoc/>
    protected override System.Drawing.Bitmap Icon => Resources.RenderLocalMapping_24x24;

    /// <inheritdoc/>
    public Component_TextureMappingLocalAdjustment()
      : base("Texture Mapping Adjustment", "Mapping Adjustment", "Texture Mapping Adjustment", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    /// <summary>
    /// Both properties hand the shared static arrays to the base class, so every instance of this
    /// component starts from the same definitions.
    /// </summary>
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <inheritdoc/>
    public override void VariableParameterMaintenance()
    {
      // The base call runs before the named values are attached, so the lookups below see the
      // current parameter list.
      base.VariableParameterMaintenance();

      // Each lookup is by parameter name and is skipped when the parameter is absent or not an
      // integer parameter, so a missing or replaced mode input needs no special handling here.
      var projectionIndex = Params.IndexOfInputParam("Projection");
      if (projectionIndex >= 0 && Params.Input[projectionIndex] is Param_Integer projection)
      {
        // Clearing first means repeated maintenance calls rebuild the list instead of adding each
        // name again; the integers come from the Rhino enum, so they match what SolveInstance
        // later casts back.
        projection.ClearNamedValues();
        projection.AddNamedValue("Mapping Channel", (int)TextureProjectionMode.MappingChannel);
        projection.AddNamedValue("View", (int)TextureProjectionMode.View);
        projection.AddNamedValue("WCS/OCS", (int)TextureProjectionMode.OcsWcs);
        projection.AddNamedValue("Environment Map", (int)TextureProjectionMode.EnvironmentMap);
        projection.AddNamedValue("WCS/OCS (box style)", (int)TextureProjectionMode.OcsWcsBox);
        projection.AddNamedValue("Screen", (int)TextureProjectionMode.Screen);
      }

      var envMappingIndex = Params.IndexOfInputParam("Env. Mapping Mode");
      if (envMappingIndex >= 0 && Params.Input[envMappingIndex] is Param_Integer envMapping)
      {
        // Environment mapping choices use the same clear-then-add pattern; the Automatic label is
        // bound to the enum's None member.
        envMapping.ClearNamedValues();
        envMapping.AddNamedValue("Automatic", (int)TextureEnvironmentMappingMode.None);
        envMapping.AddNamedValue("Spherical", (int)TextureEnvironmentMappingMode.Spherical);
        envMapping.AddNamedValue("Environment Map", (int)TextureEnvironmentMappingMode.EnvironmentMap);
        envMapping.AddNamedValue("Box", (int)TextureEnvironmentMappingMode.Box);
        envMapping.AddNamedValue("Light Probe", (int)TextureEnvironmentMappingMode.LightProbe);
        envMapping.AddNamedValue("Cube", (int)TextureEnvironmentMappingMode.Cube);
        envMapping.AddNamedValue("Vertical Cross Cube", (int)TextureEnvironmentMappingMode.VerticalCrossCube);
        envMapping.AddNamedValue("Horizontal Cross Cube", (int)TextureEnvironmentMappingMode.HorizontalCrossCube);
        envMapping.AddNamedValue("Hemispherical", (int)TextureEnvironmentMappingMode.Hemispherical);
      }

      var wrapTypeIndex = Params.IndexOfInputParam("Wrap Type");
      if (wrapTypeIndex >= 0 && Params.Input[wrapTypeIndex] is Param_Integer wrapType)
      {
        // Only the two wrap types are offered as named values; other integers can still be typed
        // in, since the input is a plain integer parameter.
        wrapType.ClearNamedValues();
        wrapType.AddNamedValue("Clamped", (int)TextureWrapType.Clamped);
        wrapType.AddNamedValue("Repeating", (int)TextureWrapType.Repeating);
      }
    }

    /// <inheritdoc/>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each read below advances inputIndex, tying the n-th TryGetData call to the n-th entry of
      // the inputs array.
      var inputIndex = 0;
      // When the texture read fails, the method returns before any validation or output, so the
      // outputs stay empty for this solve.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelRenderTexture Texture))
        return;
      // Optional inputs are read into nullable locals; null marks "not supplied", which the code
      // below treats as "keep the texture's current value".
      TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? RepeatLocked);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out Vector3d? Repeat);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out Vector3d? Size);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? OffsetLocked);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out Vector3d? Offset);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out TextureProjectionMode? Projection);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out int? MappingChannel);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out TextureEnvironmentMappingMode? EnvMappingMode);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out TextureWrapType? WrapType);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out double? RotationU);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out double? RotationV);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out double? RotationW);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? Preview);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? Preview3D);

      // The edit block runs when the texture or any setting carries a value. When it is skipped,
      // Texture is null and the later checks and outputs are also skipped.
      if (Texture != null || RepeatLocked != null || OffsetLocked != null || Repeat != null || Offset != null || Size != null || RotationU != null || RotationV != null || RotationW != null || Projection != null || MappingChannel != null || EnvMappingMode != null || Preview != null || Preview3D != null || WrapType != null)
      {
        // The edits are made on an attributes object taken from the input texture; with no texture
        // a fresh empty attributes object is used, which then has no render texture and triggers
        // the error just below.
        var attributes = Texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        if (attributes.RenderTexture == null)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input texture is null");
          return;
        }
        // Textures whose styles lack the suppressed-local-mapping flag are refused with a warning,
        // and nothing is output for them.
        if ((attributes.RenderTexture.Styles & RenderTextureStyles.SupportsSupressedLocalMapping) != RenderTextureStyles.SupportsSupressedLocalMapping)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input texture does not support local mapping modifications.");
          return;
        }

        // Repeat, offset and size are written every time: each takes the input vector when given,
        // or else the vector already stored under the same key, so an empty input writes the
        // current value back.
        Repeat = Repeat ?? attributes.RenderTexture.Fields?.GetField("rdk-texture-repeat").GetValue<Vector3d>();
        attributes.RenderTexture.Fields.Set("rdk-texture-repeat", Repeat.Value);
        Offset = Offset ?? attributes.RenderTexture.Fields?.GetField("rdk-texture-offset").GetValue<Vector3d>();
        attributes.RenderTexture.Fields.Set("rdk-texture-offset", Offset.Value);
        Size = Size ?? attributes.RenderTexture.Fields?.GetField("rdk-texture-size").GetValue<Vector3d>();
        attributes.RenderTexture.Fields.Set("rdk-texture-size", Size.Value);
        // The remaining scalar settings are written only when supplied, so empty inputs leave
        // those fields exactly as the texture had them.
        if (Projection != null) attributes.RenderTexture.Fields?.Set("rdk-texture-projection-mode", (int)Projection.Value);
        if (EnvMappingMode != null) attributes.RenderTexture?.Fields?.Set("rdk-texture-environment-mapping-mode", (int)EnvMappingMode.Value);
        if (WrapType != null) attributes.RenderTexture?.Fields?.Set("rdk-texture-wrap-type", (int)WrapType.Value);
        // The channel is clamped to at least 1 before it is stored, e.g. 0 becomes 1 and -5
        // becomes 1. The later check still tests the raw input, so an input of 0 ends in an error
        // with no outputs.
        if (MappingChannel != null) attributes.RenderTexture.Fields?.Set("rdk-texture-mapping-channel", RhinoMath.Clamp(MappingChannel.Value, 1, int.MaxValue));
        if (Preview != null) attributes.RenderTexture.Fields?.Set("rdk-texture-preview-local-mapping", Preview.Value);
        if (Preview3D != null) attributes.RenderTexture.Fields?.Set("rdk-texture-preview-in-3D", Preview3D.Value);
        if (RepeatLocked != null) attributes.RenderTexture.Fields?.Set("rdk-texture-repeat-locked", RepeatLocked.Value);
        if (OffsetLocked != null) attributes.RenderTexture.Fields?.Set("rdk-texture-offset-locked", OffsetLocked.Value);
        // Short-circuiting stops at the first rotation that fails ModuleOptions.CheckNumber, in U,
        // V, W order, and the shared error variable then holds that rotation's message.
        if (!ModuleOptions.CheckNumber(RotationU, "Rotation U", out var error) ||
            !ModuleOptions.CheckNumber(RotationV, "Rotation V", out error) ||
            !ModuleOptions.CheckNumber(RotationW, "Rotation W", out error)
          )
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, error);
          return;
        }

        // The current rotation is read from the input texture and used as the default for any axis
        // that has no input.
        var currentRotation = Texture.GetFieldValue<Vector3d>("rdk-texture-rotation");
        double? rollX = currentRotation.Value.X;
        double? rollY = currentRotation.Value.Y;
        double? rollZ = currentRotation.Value.Z;

        // Rotation fields are kept in degrees. An input whose parameter uses degrees is stored as
        // given; otherwise its radian value is converted, e.g. 1.5708 rad (π/2) is stored as about
        // 90.
        if (RotationU != null) rollX = Params.Input[Params.IndexOfInputParam("Rotation U")] is Param_Number rotU && rotU.UseDegrees ? RotationU : RhinoMath.ToDegrees(RotationU.Value);
        if (RotationV != null) rollY = Params.Input[Params.IndexOfInputParam("Rotation V")] is Param_Number rotV && rotV.UseDegrees ? RotationV : RhinoMath.ToDegrees(RotationV.Value);
        if (RotationW != null) rollZ = Params.Input[Params.IndexOfInputParam("Rotation W")] is Param_Number rotW && rotW.UseDegrees ? RotationW : RhinoMath.ToDegrees(RotationW.Value);
        // GetValueOrDefault turns any axis that is still null into 0 before the three axes are
        // combined into one vector.
        attributes.RenderTexture.Fields?.Set("rdk-texture-rotation", new Vector3d(rollX.GetValueOrDefault(), rollY.GetValueOrDefault(), rollZ.GetValueOrDefault()));

        // The edited attributes are turned back into model data; the as cast yields null if that
        // data is not a ModelRenderTexture, which the later null checks then skip.
        Texture = attributes.ToModelData() as ModelRenderTexture;
      }

      // Mode checks read the stored field, not the input, so they also catch invalid values that
      // came in on the texture itself rather than through this component.
      if (Texture != null)
      {
        // Local sanity checks
        Type projectionModeType = typeof(TextureProjectionMode);
        // Enum.IsDefined succeeds only for an integer equal to a declared TextureProjectionMode
        // member; e.g. an input of 99 is written to the field and then rejected here.
        if (!Enum.IsDefined(projectionModeType, ((ModelRenderTexture.Attributes)Texture.Attribs).RenderTexture?.Fields?.GetField("rdk-texture-projection-mode")?.GetValue<int>()))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Projection mode is not valid");
          return;
        }
      }
      // Only the raw channel input is tested here, so a channel already stored on the texture
      // passes without this check.
      if (MappingChannel != null && MappingChannel <= 0)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Mapping channel must be greater than zero");
        return;
      }
      if (Texture != null)
      {
        Type envMappingModeType = typeof(TextureEnvironmentMappingMode);
        // Same defined-value test for the environment mapping mode, also applied to the value
        // stored on the rebuilt texture.
        if (!Enum.IsDefined(envMappingModeType, ((ModelRenderTexture.Attributes)Texture.Attribs).RenderTexture?.Fields?.GetField("rdk-texture-environment-mapping-mode")?.GetValue<int>()))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Environment mapping mode type is not valid");
          return;
        }
      }

      // Outputs are read back from the final texture rather than echoed from the inputs, so they
      // show the value each field actually holds after the edits.
      if (Texture != null)
      {
        // outputIndex walks the outputs array in the same order as the inputs, so each TrySetData
        // call must stay in step with its definition.
        var outputIndex = 0;
        // Each value is passed as a lambda, so the field lookup runs inside TrySetData.
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture);
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<bool>("rdk-texture-repeat-locked"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<Vector3d>("rdk-texture-repeat"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<Vector3d>("rdk-texture-size"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<bool>("rdk-texture-offset-locked"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<Vector3d>("rdk-texture-offset"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<int>("rdk-texture-projection-mode"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<int>("rdk-texture-mapping-channel"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<int>("rdk-texture-environment-mapping-mode"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<int>("rdk-texture-wrap-type"));
        // The stored rotation is in degrees. An output parameter set to degrees returns it as
        // stored; otherwise it is converted, e.g. 90 becomes about 1.5708 rad.
        TrySetData(DA, outputs[outputIndex++].Param.Name, () =>
        {
          var rotation = Texture.GetFieldValue<Vector3d>("rdk-texture-rotation");
          if (rotation != null)
            return (Params.Output[Params.IndexOfOutputParam("Rotation U")] is Param_Number rotU && rotU.UseDegrees) ? Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.X : RhinoMath.ToRadians(Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.X);
          else
            return Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.X;
        });
        // Same degree-to-radian rule for the V axis, using the Y component of the stored rotation
        // vector.
        TrySetData(DA, outputs[outputIndex++].Param.Name, () =>
        {
          var rotation = Texture.GetFieldValue<Vector3d>("rdk-texture-rotation");
          if (rotation != null)
          return (Params.Output[Params.IndexOfOutputParam("Rotation V")] is Param_Number rotV && rotV.UseDegrees) ? Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.Y : RhinoMath.ToRadians(Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.Y);
          else
            return Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.Y;
        });
        // Same rule for the W axis, using the Z component.
        TrySetData(DA, outputs[outputIndex++].Param.Name, () =>
        {
          var rotation = Texture.GetFieldValue<Vector3d>("rdk-texture-rotation");
          if (rotation != null)
            return (Params.Output[Params.IndexOfOutputParam("Rotation W")] is Param_Number rotW && rotW.UseDegrees) ? Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.Z : RhinoMath.ToRadians(Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.Z);
          else
            return Texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value.Z;
        });
        // The two preview flags are the last two outputs, matching the order of the last two
        // inputs.
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<bool>("rdk-texture-preview-local-mapping"));
        TrySetData(DA, outputs[outputIndex++].Param.Name, () => Texture.GetFieldValue<bool>("rdk-texture-preview-in-3D"));
      }
    }
  }
}
