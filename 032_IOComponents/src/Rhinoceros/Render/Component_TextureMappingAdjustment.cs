/*
 * Takes a render texture and optional local-mapping settings, writes the given settings into the
 * texture's render-content fields, rebuilds the texture and outputs the texture with every mapping
 * field read back from it. The inputs and outputs arrays are read strictly by position in
 * SolveInstance through running indices, so their order is part of the contract.
 * BeforeSolveInstance captures the Rhino document's model units into a shared field, SolveInstance
 * uses it to convert sizes between model units and the texture's own units, and AfterSolveInstance
 * resets it. VariableParameterMaintenance attaches pick-lists of named enum values to three
 * integer inputs, looking each one up by name.
 */
using Eto.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;
using IOComponents.Rhinoceros;
using IOComponents.Rhinoceros.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.Render
{
	/// <summary>
	/// Grasshopper component whose solve step reads from and writes to the texture's field set
	/// under fixed rdk-texture-* keys.
	/// </summary>
	public class Component_TextureMappingAdjustment : ZuiComponent
	{
		/// <summary>
		/// Input definitions in the exact order SolveInstance consumes them with inputs[i++];
		/// inserting, removing or reordering an entry shifts every later read onto the wrong
		/// parameter. Only the texture is required, and every other input is optional so an empty
		/// one leaves that setting untouched.
		/// </summary>
		static readonly ParamDefinition[] inputs = new[]
		{
			new ParamDefinition(new Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderTexture()
			{
				Name = "Texture",
				NickName = "T",
				Description = "Texture"
			}, ParamRelevance.Binding),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Scale Locked",
				NickName = "Sl",
				Description = "Repeat/Size Locked",
				Optional = true
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_SizeVector()
			{
				Name = "Repeat",
				NickName = "R",
				Description = "Repeat the texture in UVW directions",
				Optional = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_SizeVector()
			{
				Name = "Size",
				NickName = "S",
				Description = "Size of the texture in XYZ directions (model units)",
				Optional = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Offset Locked",
				NickName = "Ol",
				Description = "Offset Locked",
				Optional = true
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_SizeVector()
			{
				Name = "Offset",
				NickName = "O",
				Description = "Offset the texture in UVW directions",
				Optional = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Number()
			{
				Name = "Rotation U",
				NickName = "Ru",
				Description = "Rotation U",
				Optional = true,
				AngleParameter = true,
				UseDegrees = true,
				Minimum = 0.0,
				Maximum = 1.0,
				Validate = Param_Number.Validator.Wrap
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_Number()
			{
				Name = "Rotation V",
				NickName = "Rv",
				Description = "Rotation V",
				Optional = true,
				AngleParameter = true,
				UseDegrees = true,
				Minimum = 0.0,
				Maximum = 1.0,
				Validate = Param_Number.Validator.Wrap
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_Number()
			{
				Name = "Rotation W",
				NickName = "Rw",
				Description = "Rotation W",
				Optional = true,
				AngleParameter = true,
				UseDegrees = true,
				Minimum = 0.0,
				Maximum = 1.0,
				Validate = Param_Number.Validator.Wrap
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Projection",
				NickName = "P",
				Description = 
					"Projection Mode:\r\n" +
					$"{TextureProjectionMode.MappingChannel:D}) Mapping Channel\r\n" +
					$"{TextureProjectionMode.View:D}) View\r\n" +
					$"{TextureProjectionMode.WorldCoordinate:D}) WCS/OCS\r\n" +
					$"{TextureProjectionMode.EnvironmentMap:D}) Environment Map\r\n" +
					$"{TextureProjectionMode.WorldCoordinateBox:D}) WCS/OCS (box style)\r\n" +
					$"{TextureProjectionMode.Screen:D}) Screen\r\n",
				Optional = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Mapping Channel",
				NickName = "Mc",
				Description = "Mapping Channel",
				Optional = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Env. Mapping Mode",
				NickName = "E",
				Description =
					"Environment Mapping Mode:\r\n" +
					$"{TextureEnvironmentMappingMode.Automatic:D}) Automatic\r\n" +
					$"{TextureEnvironmentMappingMode.Sphere:D}) Spherical\r\n" +
					$"{TextureEnvironmentMappingMode.EnvironmentMap:D}) Environment Map\r\n" +
					$"{TextureEnvironmentMappingMode.Box:D}) Box\r\n" +
					$"{TextureEnvironmentMappingMode.LightProbe:D}) Light Probe\r\n" +
					$"{TextureEnvironmentMappingMode.Cube:D}) Cube\r\n" +
					$"{TextureEnvironmentMappingMode.VerticalCross:D}) Vertical Cross Cube\r\n" +
					$"{TextureEnvironmentMappingMode.HorizontalCross:D}) Horizontal Cross Cube\r\n" +
					$"{TextureEnvironmentMappingMode.Hemispherical:D}) Hemispherical\r\n"
				,
				Optional = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Wrap Type",
				NickName = "Wt",
				Description =
					"Wrap Type:\r\n" +
					$"{TextureWrapType.Clamped:D}) Clamped\r\n" +
					$"{TextureWrapType.Repeating:D}) Repeating\r\n",
				Optional = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Preview Local",
				NickName = "Pl",
				Description = "Preview Local Mapping",
				Optional = true
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Preview 3D",
				NickName = "P3D",
				Description = "Preview in 3D",
				Optional = true
			}, ParamRelevance.Secondary)
		};

		/// <summary>
		/// Output definitions that mirror the inputs one-for-one; SolveInstance fills them with
		/// outputs[o++] in this same order, so the two arrays and the output block at the end of
		/// SolveInstance must change together.
		/// </summary>
		static readonly ParamDefinition[] outputs = new[]
		{
			new ParamDefinition(new Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderTexture()
			{
				Name = "Texture",
				NickName = "T",
				Description = "Texture"
			}, ParamRelevance.Binding),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Scale Locked",
				NickName = "Sl",
				Description = "Repeat/Size Locked"
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_SizeVector()
			{
				Name = "Repeat",
				NickName = "R",
				Description = "Repeat the texture in UVW directions"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_SizeVector()
			{
				Name = "Size",
				NickName = "S",
				Description = "Size of the texture in XYZ directions (model units)"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Offset Locked",
				NickName = "Ol",
				Description = "Offset Locked"
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_SizeVector()
			{
				Name = "Offset",
				NickName = "O",
				Description = "Offset the texture in UVW directions"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Number()
			{
				Name = "Rotation U",
				NickName = "Ru",
				Description = "Rotation U",
				AngleParameter = true,
				UseDegrees = true
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_Number()
			{
				Name = "Rotation V",
				NickName = "Rv",
				Description = "Rotation V",
				AngleParameter = true,
				UseDegrees = true
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_Number()
			{
				Name = "Rotation W",
				NickName = "Rw",
				Description = "Rotation W",
				AngleParameter = true,
				UseDegrees = true
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Projection",
				NickName = "P",
				Description = 
					"Projection Mode:\r\n" +
					$"{TextureProjectionMode.MappingChannel:D}) Mapping Channel\r\n" +
					$"{TextureProjectionMode.View:D}) View\r\n" +
					$"{TextureProjectionMode.WorldCoordinate:D}) WCS/OCS\r\n" +
					$"{TextureProjectionMode.EnvironmentMap:D}) Environment Map\r\n" +
					$"{TextureProjectionMode.WorldCoordinateBox:D}) WCS/OCS (box style)\r\n" +
					$"{TextureProjectionMode.Screen:D}) Screen\r\n",
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Mapping Channel",
				NickName = "Mc",
				Description = "Mapping Channel"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Env. Mapping Mode",
				NickName = "E",
				Description =
					"Environment Mapping Mode:\r\n" +
					$"{TextureEnvironmentMappingMode.Automatic:D}) Automatic\r\n" +
					$"{TextureEnvironmentMappingMode.Sphere:D}) Spherical\r\n" +
					$"{TextureEnvironmentMappingMode.EnvironmentMap:D}) Environment Map\r\n" +
					$"{TextureEnvironmentMappingMode.Box:D}) Box\r\n" +
					$"{TextureEnvironmentMappingMode.LightProbe:D}) Light Probe\r\n" +
					$"{TextureEnvironmentMappingMode.Cube:D}) Cube\r\n" +
					$"{TextureEnvironmentMappingMode.VerticalCross:D}) Vertical Cross Cube\r\n" +
					$"{TextureEnvironmentMappingMode.HorizontalCross:D}) Horizontal Cross Cube\r\n" +
					$"{TextureEnvironmentMappingMode.Hemispherical:D}) Hemispherical\r\n"
				,
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Integer()
			{
				Name = "Wrap Type",
				NickName = "Wt",
				Description =
					"Wrap Type:\r\n" +
					$"{TextureWrapType.Clamped:D}) Clamped\r\n" +
					$"{TextureWrapType.Repeating:D}) Repeating\r\n"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Preview Local",
				NickName = "Pl",
				Description = "Preview Local Mapping"
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Param_Boolean()
			{
				Name = "Preview 3D",
				NickName = "P3D",
				Description = "Preview in 3D"
			}, ParamRelevance.Secondary)
		};

		public override GH_Exposure Exposure => GH_Exposure.tertiary;
		/// <summary>
		/// Grasshopper identifies saved instances of the component by this GUID, so it must stay
		/// constant.
		/// </summary>
		public override Guid ComponentGuid => new Guid("{EA944EAC-3F50-46A5-BBD3-F0D158D644D5}");
		protected override Bitmap Icon => Resources.RenderLocalMapping_24x24;

		/// <summary>
		/// Shared between the three solve hooks: set from the document before solving, used for
		/// size conversion during solving, and put back to millimeters afterwards.
		/// </summary>
		LengthUnit ModelUnits = LengthUnit.Millimeters;
		public Component_TextureMappingAdjustment() : base("Texture Mapping Adjustment", "Mapping Adjustment", "Texture Mapping Adjustment", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }
		protected override ParamDefinition[] Inputs  => inputs;
		protected override ParamDefinition[] Outputs => outputs;

		/// <summary>
		/// Rebuilds the named-value lists on the projection, environment-mapping and wrap-type
		/// inputs so users can pick modes by name while the parameters still carry plain integers.
		/// Each input is found by its Name, so renaming one in the inputs array makes this method
		/// skip it without any message.
		/// </summary>
		public override void VariableParameterMaintenance()
		{
			base.VariableParameterMaintenance();

			// Projection
			var projection               = Params.IndexOfInputParam("Projection");
			// IndexOfInputParam gives a negative index when no input has that name, and the type
			// test keeps the named values off any input that is not an integer parameter.
			if (projection               >= 0
				&& Params.Input[projection] is Param_Integer projectionParam
				&& projectionParam         != null)
			{
				// Clearing first means that running maintenance again rebuilds the list instead of
				// appending a second copy of each entry.
				projectionParam.ClearNamedValues();
				projectionParam.AddNamedValue("Mapping Channel", (int) TextureProjectionMode.MappingChannel);
				projectionParam.AddNamedValue("WCS/OCS (box style)", (int) TextureProjectionMode.WorldCoordinateBox);
				projectionParam.AddNamedValue("WCS/OCS", (int) TextureProjectionMode.WorldCoordinate);
				projectionParam.AddNamedValue("Screen", (int) TextureProjectionMode.Screen);
				projectionParam.AddNamedValue("Environment Map", (int) TextureProjectionMode.EnvironmentMap);
			}

			// Environment Mapping
			var environmentMapping = Params.IndexOfInputParam("Env. Mapping Mode");
			if (environmentMapping >= 0
				&& Params.Input[environmentMapping] is Param_Integer environmentMappingParam
				&& environmentMappingParam != null)
			{
				environmentMappingParam.ClearNamedValues();
				environmentMappingParam.AddNamedValue("Automatic",            (int) TextureEnvironmentMappingMode.Automatic);
				environmentMappingParam.AddNamedValue("Spherical",            (int) TextureEnvironmentMappingMode.Sphere);
				environmentMappingParam.AddNamedValue("Environment Map",      (int) TextureEnvironmentMappingMode.EnvironmentMap);
				environmentMappingParam.AddNamedValue("Box",                  (int) TextureEnvironmentMappingMode.Box);
				environmentMappingParam.AddNamedValue("Light Probe",          (int) TextureEnvironmentMappingMode.LightProbe);
				environmentMappingParam.AddNamedValue("Cube",                 (int) TextureEnvironmentMappingMode.Cube);
				environmentMappingParam.AddNamedValue("Vertical Cross Cube",  (int) TextureEnvironmentMappingMode.VerticalCross);
				environmentMappingParam.AddNamedValue("Horizontal Cross Cube",(int) TextureEnvironmentMappingMode.HorizontalCross);
				environmentMappingParam.AddNamedValue("Hemispherical",        (int) TextureEnvironmentMappingMode.Hemispherical);
			}

			// Wrap Type
			var wrapType               = Params.IndexOfInputParam("Wrap Type");
			if (wrapType               >= 0
				&& Params.Input[wrapType] is Param_Integer wrapTypeParam
				&& wrapTypeParam         != null)
			{
				wrapTypeParam.ClearNamedValues();
				wrapTypeParam.AddNamedValue("Clamped",   (int) TextureWrapType.Clamped);
				wrapTypeParam.AddNamedValue("Repeating", (int) TextureWrapType.Repeating);
			}
		}

		/// <summary>
		/// Both the plain and the box-style world-coordinate projections count as world
		/// projections, which decides whether Size or Repeat leads in SolveInstance.
		/// </summary>
		static bool IsWorldCoordinateProjection(TextureProjectionMode projection) => (projection == TextureProjectionMode.WorldCoordinate || projection == TextureProjectionMode.WorldCoordinateBox);
		/// <summary>
		/// Size and repeat are inverse pairs scaled by 3, so repeat 2 gives size 1.5 and size 0.5
		/// gives repeat 6; a zero component divides to positive infinity instead of throwing,
		/// because this is double arithmetic.
		/// </summary>
		static double ToSize(double repeat) => 3.0 / repeat;
		static double ToRepeat(double size) => 3.0 / size;

		/// <summary>
		/// Captures the model units once per solve so every iteration of SolveInstance converts
		/// with the same value.
		/// </summary>
		protected override void BeforeSolveInstance()
		{
			base.BeforeSolveInstance();
			// Falls back to millimeters when the component is not in a Grasshopper document.
			ModelUnits = OnPingDocument()?.RhinoDocument.ModelUnits ?? LengthUnit.Millimeters;
		}
		protected override void SolveInstance(IGH_DataAccess DA)
		{
			// Running index into inputs, advanced once per read so each read lines up with the
			// array order.
			int i = 0;
			// The texture is the only required input; without it the solve returns before any
			// output is set.
			if (!TryGetData<Grasshopper.Rhinoceros.Render.ModelRenderTexture>(DA, inputs[i++].Param.Name, out var texture)) return; // Texture

			// The settings arrive as nullable values, and null means the input was left empty,
			// which is why every later write is guarded by HasValue.
			TryGetData<bool>(DA, inputs[i++].Param.Name, out var repeatLocked);
			TryGetData<Vector3d>(DA, inputs[i++].Param.Name, out var repeat);
			TryGetData<Vector3d>(DA, inputs[i++].Param.Name, out var size);
			TryGetData<bool>(DA, inputs[i++].Param.Name, out var offsetLocked);
			TryGetData<Vector3d>(DA, inputs[i++].Param.Name, out var offset);
			TryGetDegrees(DA, inputs[i++].Param.Name, out var rotationU);
			TryGetDegrees(DA, inputs[i++].Param.Name, out var rotationV);
			TryGetDegrees(DA, inputs[i++].Param.Name, out var rotationW);
			TryGetData<TextureProjectionMode>(DA, inputs[i++].Param.Name, out var projection);
			TryGetData<int>(DA, inputs[i++].Param.Name, out var mappingChannel);
			TryGetData<TextureEnvironmentMappingMode>(DA, inputs[i++].Param.Name, out var environmentMappingMode);
			TryGetData<TextureWrapType>(DA, inputs[i++].Param.Name, out var wrapType);
			TryGetData<bool>(DA, inputs[i++].Param.Name, out var previewLocal);
			TryGetData<bool>(DA, inputs[i++].Param.Name, out var preview3D);
			// The texture is changed and rebuilt only when at least one setting was supplied;
			// otherwise it passes through unchanged to validation and output.
			if (AnyHasValue(repeatLocked, offsetLocked, repeat, offset, size, rotationU, rotationV, rotationW, projection, mappingChannel, environmentMappingMode, previewLocal, preview3D, wrapType))
			{
				var attributes = texture?.ToAttributes() ?? new Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes();
				// Only attributes that hold a RenderTexture can be modified; in every other case
				// the rebuild still runs with nothing changed.
				if (attributes.RenderTexture is RenderTexture renderTexture)
				{
					// Textures without the local-mapping style get a warning and none of their
					// fields are touched, although the texture is still rebuilt and output.
					if (!renderTexture.Styles.HasFlag(RenderContentStyles.LocalTextureMapping))
					{
						AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Input texture does not support local mapping modifications.");
					}
					else
					{
						// Projection
						if (projection.HasValue) renderTexture.Fields?.Set("rdk-texture-projection-mode", (int) projection.Value);

						// Repeat/Size
						if (AnyHasValue(repeat, size))
						{
							// The projection is read back from the fields instead of taken from
							// the input, so the repeat/size rule follows the projection just
							// written or, when none was given, the one already stored; a missing
							// field leaves the enum's default value.
							TextureProjectionMode type = default;
							if (renderTexture.Fields.TryGetValue("rdk-texture-projection-mode", out int proj)) type = (TextureProjectionMode) proj;

							// The texture's own length units, which the size field is stored in.
							var unit = renderTexture.ModelUnits;
							// In world projections Size leads: repeat alone derives the size,
							// while size alone, or both, derives repeat from size and overwrites
							// any given repeat. Example: repeat (2,2,2) with no size gives size
							// (1.5,1.5,1.5).
							if (IsWorldCoordinateProjection(type))
							{
								if (!size.HasValue && repeat.HasValue)
									size = new Vector3d(ToSize(repeat.Value.X), ToSize(repeat.Value.Y), ToSize(repeat.Value.Z));
								else repeat = new Vector3d(ToRepeat(size.Value.X), ToRepeat(size.Value.Y), ToRepeat(size.Value.Z));

								if (repeat.HasValue) renderTexture.Fields.Set("rdk-texture-repeat", repeat.Value);
								// Size is converted from the document's model units into the
								// texture's units before storing; the size output applies the
								// reverse conversion.
								if (size  .HasValue) renderTexture.Fields.Set("rdk-texture-size", size.Value * LengthUnit.Scale(ModelUnits, unit));
							}
							else
							{
								// In every other projection Repeat leads: size alone derives
								// repeat, while repeat alone, or both, derives size from repeat.
								// Example: size (0.5,1,3) gives repeat (6,3,1).
								if (!repeat.HasValue && size.HasValue)
									repeat = new Vector3d(ToRepeat(size.Value.X), ToRepeat(size.Value.Y), ToRepeat(size.Value.Z));
								else size = new Vector3d(ToSize(repeat.Value.X), ToSize(repeat.Value.Y), ToSize(repeat.Value.Z));

								// Here size is written before repeat, the opposite order from the
								// world-projection branch.
								if (size  .HasValue) renderTexture.Fields.Set("rdk-texture-size", size.Value * LengthUnit.Scale(ModelUnits, unit));
								if (repeat.HasValue) renderTexture.Fields.Set("rdk-texture-repeat", repeat.Value);
							}
						}

						// Offset
						if (offset.HasValue) renderTexture.Fields.Set("rdk-texture-offset", offset.Value);

						// Rotation
						var rotation = texture.GetFieldValue<Vector3d>("rdk-texture-rotation").Value;
						// The rotation starts from the stored value read from the incoming
						// texture, so each empty rotation input keeps its current angle while
						// given ones replace their component.
						if (rotationU.HasValue) rotation.X = rotationU.Value;
						if (rotationV.HasValue) rotation.Y = rotationV.Value;
						if (rotationW.HasValue) rotation.Z = rotationW.Value;
						// The rotation field is written whenever local mapping is supported, even
						// when no rotation input was given, in which case it receives the value it
						// already had.
						renderTexture.Fields.Set("rdk-texture-rotation", new Vector3d(rotation.X, rotation.Y, rotation.Z));

						// Misc
						if (repeatLocked             .HasValue) renderTexture.Fields.Set("rdk-texture-repeat-locked",               repeatLocked             .Value);
						if (offsetLocked             .HasValue) renderTexture.Fields.Set("rdk-texture-offset-locked",               offsetLocked             .Value);
						if (environmentMappingMode   .HasValue) renderTexture.Fields.Set("rdk-texture-environment-mapping-mode",    (int) environmentMappingMode.Value);
						if (wrapType                 .HasValue) renderTexture.Fields.Set("rdk-texture-wrap-type",                   (int) wrapType              .Value);
						// The stored channel is clamped to at least 1, so 0 or -5 are stored as 1,
						// though the raw input is still checked again below.
						if (mappingChannel           .HasValue) renderTexture.Fields.Set("rdk-texture-mapping-channel",             RhinoMath.Clamp(mappingChannel.Value, 1, int.MaxValue));
						if (previewLocal             .HasValue) renderTexture.Fields.Set("rdk-texture-preview-local-mapping",       previewLocal             .Value);
						if (preview3D                .HasValue) renderTexture.Fields.Set("rdk-texture-preview-in-3D",               preview3D                .Value);
					}
				}

				// Builds the resulting texture from the edited attributes; if the result is not a
				// ModelRenderTexture, texture becomes null and no outputs are set.
				texture = attributes.ToModelData() as Grasshopper.Rhinoceros.Render.ModelRenderTexture;
			}

			// Checks the projection mode stored on the resulting texture against the enum; an
			// undefined value such as an input of 99 stops the solve with an error before any
			// output is set.
			if (texture != null)   { var projectionMode = (texture.Attribs as Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes).RenderTexture?.Fields?.GetField("rdk-texture-projection-mode")?.GetValue<int>(); if (projectionMode.HasValue && !Enum.IsDefined(typeof(TextureProjectionMode), projectionMode.Value)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Projection mode is not valid"); return; } }
			// The raw input is checked, not the clamped field, so a channel input of 0 is stored
			// as 1 above yet still ends the solve here with an error.
			if (mappingChannel.HasValue) { if (mappingChannel <= 0) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Mapping channel must be greater than zero"); return; } }
			// Same enum check for the environment mapping mode stored on the texture, also ending
			// the solve without outputs.
			if (texture != null)   { var environmentMapping = (texture.Attribs as Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes).RenderTexture?.Fields?.GetField("rdk-texture-environment-mapping-mode")?.GetValue<int>(); if (environmentMapping.HasValue && !Enum.IsDefined(typeof(TextureEnvironmentMappingMode), environmentMapping.Value)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Environment mapping mode type is not valid"); return; } }

			// Outputs are filled only when a texture exists, each value read back from the
			// texture's fields rather than taken from the inputs, so empty inputs still report the
			// current settings.
			if (texture != null)
			{
				// Running index into outputs, advanced once per write to match the outputs array
				// order.
				int o = 0;
				TrySetData<Grasshopper.Rhinoceros.Render.ModelRenderTexture>(DA, outputs[o++].Param.Name, () => texture);
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-repeat-locked"));
				TrySetData<Vector3d?>        (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<Vector3d>("rdk-texture-repeat"));
				// Converts the stored size from the texture's units back into model units, the
				// reverse of the conversion used when writing.
				TrySetData<Vector3d?>        (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<Vector3d>("rdk-texture-size") * LengthUnit.Scale(texture.Units, ModelUnits));
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-offset-locked"));
				TrySetData<Vector3d?>        (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<Vector3d>("rdk-texture-offset"));
				// Each rotation output reads the stored rotation vector again and takes one
				// component; the null-conditional access passes null through when the field has no
				// value.
				TrySetDegrees                (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<Vector3d>("rdk-texture-rotation")?.X);
				TrySetDegrees                (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<Vector3d>("rdk-texture-rotation")?.Y);
				TrySetDegrees                (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<Vector3d>("rdk-texture-rotation")?.Z);
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<int>("rdk-texture-projection-mode"));
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<int>("rdk-texture-mapping-channel"));
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<int>("rdk-texture-environment-mapping-mode"));
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<int>("rdk-texture-wrap-type"));
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-preview-local-mapping"));
				TrySetData                   (DA, outputs[o++].Param.Name, () => texture.GetFieldValue<bool>("rdk-texture-preview-in-3D"));
			}
		}
		/// <summary>
		/// Puts the units back to millimeters after the solve, so a later solve outside a document
		/// does not inherit the units of the previous one.
		/// </summary>
		protected override void AfterSolveInstance()
		{
			ModelUnits = LengthUnit.Millimeters;
			base.AfterSolveInstance();
		}
	}
}
