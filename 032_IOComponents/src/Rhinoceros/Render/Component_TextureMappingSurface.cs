/*
 * Builds or edits a texture mapping that uses surface parameters. An existing mapping supplies the
 * starting attributes, and the optional channel, name and projection inputs override them. Every
 * solve forces the surface parameter mapping type, a single texture space and no capping, then
 * converts the attributes back into a mapping whose parts go to the outputs. There is no geometry
 * input, so offset, size and rotation come only from the incoming mapping or the defaults. Inputs
 * and outputs are read by position, so their order must match the TryGetData and TrySetData calls.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.Render
{
	public class Component_TextureMappingSurface : ZuiComponent
	{
		/// <summary>
		/// Static and shared by every instance. The order here fixes, through inIndex, which typed
		/// read in SolveInstance gets each name.
		/// </summary>
		private static readonly ParamDefinition[] inputs = {
			new ParamDefinition(
				new Param_ModelTextureMapping
				{
					Name = "Texture Mapping",
					NickName = "Tm",
					Description = "The object texture mapping",
					Optional = true
				},
				ParamRelevance.Binding
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Channel",
					NickName = "Ch",
					Description = "The mapping channel",
					Optional = true
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_String
				{
					Name = "Name",
					NickName = "N",
					Description = "The name of the texture mapping",
					Optional = true
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Projection",
					NickName = "P",
					Description = $"Projection type: \r\n{Projection.ClosestPoint:D}) Closest Point\r\n{Projection.Ray:D}) Ray",
					Optional = true
				},
				ParamRelevance.Secondary
			)
		};

		private static readonly ParamDefinition[] outputs = {
			new ParamDefinition(
				new Param_ModelTextureMapping
				{
					Name = "Texture Mapping",
					NickName = "Tm",
					Description = "The object texture mapping"
				},
				ParamRelevance.Binding
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Channel",
					NickName = "Ch",
					Description = "The mapping channel"
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_String
				{
					Name = "Name",
					NickName = "N",
					Description = "The name of the texture mapping"
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Projection",
					NickName = "P",
					Description = $"Projection type: \r\n{Projection.ClosestPoint:D}) Closest Point\r\n{Projection.Ray:D}) Ray"
				},
				ParamRelevance.Secondary
			)
		};

		public override GH_Exposure Exposure =>
			GH_Exposure.septenary | GH_Exposure.obscure;

		public override Guid ComponentGuid =>
			new Guid("{c0eb2210-583e-44c9-ad69-8ad279734845}");

		protected override Bitmap Icon =>
			Properties.Resources.UVMapping_Surface_24x24;

		public Component_TextureMappingSurface() : base("Surface Texture Mapping", "Surface Mapping", "Modify or inspect the attributes of a surface texture mapping", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes)
		{
		}

		protected override ParamDefinition[] Inputs =>
			inputs;

		protected override ParamDefinition[] Outputs =>
			outputs;

		public override void VariableParameterMaintenance()
		{
			base.VariableParameterMaintenance();

			// Looked up by name. If Projection has been removed or is not an integer parameter,
			// its named values are left alone.
			var projectionIndex = Params.IndexOfInputParam("Projection");

			if (projectionIndex >= 0)
			{
				if (Params.Input[projectionIndex] is Param_Integer projection)
				{
					// Clearing first keeps repeated calls from adding Closest Point and Ray twice.
					projection.ClearNamedValues();

					projection.AddNamedValue(@"Closest Point", (int)Projection.ClosestPoint);
					projection.AddNamedValue("Ray", (int)Projection.Ray);
				}
			}
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			int inIndex = 0;

			// A failed read ends the solve before any output is set.
			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out ModelTextureMapping texMap))
				return;

			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out int? channel))
				return;

			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out string name))
				return;

			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out Projection? projection))
				return;

			if (projection != null)
			{
				// Invalid when the integer names no Projection member, or names one ordered below
				// ClosestPoint.
				if (!Enum.IsDefined(typeof(Projection), projection) || ((Projection)projection < Projection.ClosestPoint))
				{
					AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "The projection type is invalid.");
					return;
				}
			}

			// Incoming attributes are kept wherever no input overrides them. With no mapping,
			// defaults are used.
			var attributes = texMap?.ToAttributes() ?? new ModelTextureMapping.Attributes();

			// Overwritten on every solve, so an incoming sphere or other mapping type is turned
			// into a surface parameter mapping here.
			attributes.MappingType = TextureMappingType.SurfaceParameters;
			attributes.TextureSpace = TextureSpace.Single;
			attributes.Capped = false;

			if (name != null)
				attributes.Name = name;

			if (channel != null)
				attributes.Channel = channel;

			if (projection != null)
				attributes.Projection = (Projection)projection;

			// If the converted data is not a ModelTextureMapping, texMap becomes null and every
			// output lambda below yields null.
			texMap = attributes.ToModelData() as ModelTextureMapping;

			int outIndex = 0;
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap);
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap?.Channel);
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap?.Name);
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap?.Projection);
		}
	}
}
