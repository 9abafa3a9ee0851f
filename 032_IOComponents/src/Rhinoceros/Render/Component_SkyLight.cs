/*
 * Grasshopper component that takes an optional skylight, applies any supplied enabled flag,
 * custom-environment flag or environment to it, and outputs the resulting skylight along with
 * those three properties. The input and output tables are read by position in SolveInstance, so
 * their order must match the order of the reads and writes there. Edits go through an Attributes
 * object, which is then converted back into skylight model data.
 */
using Grasshopper.Kernel;
using static Grasshopper.Rhinoceros.ModelData;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Render;
using IOComponents.Properties;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.Render
{
	public class Component_SkyLight : ZuiComponent
	{
		/// <summary>
		/// The order here is the order SolveInstance reads with its running index: skylight,
		/// enabled, custom environment, environment.
		/// </summary>
		private static readonly ParamDefinition[] inputs = new ParamDefinition[4]
		{
			new ParamDefinition(new Param_ModelContent
			{
				Name = "Skylight",
				NickName = "Sk",
				Description = "The Rhino skylight",
				Optional = true,
				Access = GH_ParamAccess.item
			}),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean
			{
				Name = "Enabled",
				NickName = "E",
				Description = "Defines if the skylight is turned on (True) or off (False)",
				Optional = true
			}, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean
			{
				Name = "Custom Environment",
				NickName = "Ce",
				Description = "Defines if the skylight uses a custom environment for reflections.",
				Optional = true
			}, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderEnvironment
			{
				Name = "Environment",
				NickName = "Ev",
				Description = "Skylight Environment",
				Optional = true
			}, ParamRelevance.Primary)
		};

		private static readonly ParamDefinition[] outputs = new ParamDefinition[4]
		{
			new ParamDefinition(new Param_ModelContent
			{
				Name = "Skylight",
				NickName = "Sk",
				Description = "The Rhino skylight",
				Access = GH_ParamAccess.item
			}),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean
			{
				Name = "Enabled",
				NickName = "E",
				Description = "Defines if the skylight is turned on (True) or off (False)"
			}, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean
			{
				Name = "Custom Environment",
				NickName = "Ce",
				Description = "Defines if the skylight uses a custom environment for reflections."
			}, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderEnvironment
			{
				Name = "Environment",
				NickName = "Ev",
				Description = "Skylight Environment"
			}, ParamRelevance.Primary)
		};

		public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

		public override Guid ComponentGuid => new Guid("{727c2d89-4fde-4fac-b30d-340f84ffa0d1}");

		protected override Bitmap Icon => Resources.SkyLight_24x24;

		public Component_SkyLight()
			: base("Skylight", "Skylight", "The Rhino skylight", ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory)
		{
		}

		protected override ParamDefinition[] Inputs => inputs;

		protected override ParamDefinition[] Outputs => outputs;

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			// With no Rhino document behind the Grasshopper document, the method returns without
			// setting any output.
			if (OnPingDocument()?.RhinoDocument == null)
			{
				return;
			}
			int inputIndex = 0;
			// Each call advances inputIndex once. Because || short-circuits, the first failed read
			// skips the remaining reads, and the method returns with no outputs set.
			if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelRenderSkylight model) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? enabled) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? customEnvironment) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelRenderEnvironment environment))
			{
				return;
			}
			// The attributes are rebuilt only when at least one override is supplied. Otherwise
			// the incoming skylight passes through unchanged, even if it is null.
			if (enabled.HasValue || customEnvironment.HasValue || environment != null)
			{
				// This starts from the incoming skylight's attributes, or from defaults when none
				// is wired. For example, wiring only Enabled = false with no skylight yields a
				// default skylight with Enabled set to false.
				ModelRenderSkylight.Attributes attributes = model?.ToAttributes() ?? new ModelRenderSkylight.Attributes();
				if (enabled.HasValue)
				{
					attributes.Enabled = enabled;
				}
				if (customEnvironment.HasValue)
				{
					attributes.EnvironmentOverride = customEnvironment;
				}
				if (environment != null)
				{
					attributes.Environment = environment;
				}
				// The as cast yields null if ToModelData returns a type other than
				// ModelRenderSkylight.
				model = attributes.ToModelData() as ModelRenderSkylight;
			}
			int outputIndex = 0;
			// The null-conditional lambdas make each property output null whenever model is null.
			TrySetData(DA, outputs[outputIndex++].Param.Name, () => model);
			TrySetData(DA, outputs[outputIndex++].Param.Name, () => model?.Enabled);
			TrySetData(DA, outputs[outputIndex++].Param.Name, () => model?.EnvironmentOverride);
			TrySetData(DA, outputs[outputIndex++].Param.Name, () => model?.Environment);
		}
	}
}
