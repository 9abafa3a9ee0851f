/*
 * Builds or edits an object's render attributes as a Grasshopper component. An optional incoming
 * render value is unpacked into an attributes object. Any supplied material, shadow flag or
 * meshing parameters then replace its fields, and the merged result is emitted both whole and
 * field by field. The static input and output tables are shared by all instances, and
 * SolveInstance walks them in array order. Each entry's position must therefore match the type
 * requested for it. Inputs left empty keep whatever the incoming render attributes already
 * carried.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper.Kernel.Types;

namespace IOComponents.ModelAttributes
{
	public class Component_ObjectRenderAttributes : ZuiComponent
	{

		static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("RenderAttribute");

		/// <summary>
		/// Every input is optional. The Binding entry carries the whole render value, while the
		/// Primary and Secondary entries expose single fields that can override it.
		/// </summary>
		static readonly ParamDefinition[] inputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ObjectRender(){Name="Render", NickName="R", Description = "Object Render Attributes", Optional = true }, ParamRelevance.Binding),
			new ParamDefinition(new Param_ObjectRenderMaterial(){Name="Object Material", NickName="Om", Description = "Object Render Material", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean(){Name="Casts Shadows", NickName = "Cs", Description = "Casts Shadows", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean(){Name="Receives Shadows", NickName = "Rs", Description = "Receives Shadows", Optional = true}, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_MeshParameters(){Name="Mesh Settings", NickName="Ms", Description = "Meshing Parameters", Optional = true }, ParamRelevance.Secondary),
		};

		/// <summary>
		/// Outputs mirror the inputs one to one and in the same order, so every merged field can be
		/// written back beside the combined value.
		/// </summary>
		static readonly ParamDefinition[] outputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ObjectRender(){Name="Render", NickName="R", Description = "Object Render Attributes" }, ParamRelevance.Binding),
			new ParamDefinition(new Param_ObjectRenderMaterial(){Name="Object Material", NickName="Om", Description = "Object Render Material" }, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean(){Name="Casts Shadows", NickName = "Cs", Description = "Casts Shadows" }, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean(){Name="Receives Shadows", NickName = "Rs", Description = "Receives Shadows" }, ParamRelevance.Primary),
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_MeshParameters(){Name="Mesh Settings", NickName="Ms", Description = "Meshing Parameters" }, ParamRelevance.Secondary),
		};


		public override GH_Exposure Exposure => GH_Exposure.quarternary;
		public override Guid ComponentGuid => new Guid("{6c814c77-ec1b-44d6-bf5a-e637d4b34256}");

		protected override Bitmap Icon => _icon24x24;

		public Component_ObjectRenderAttributes()
		  : base("Render Attributes", "Render", "Object render attributes", ModuleOptions.ComponentsCategory, ModuleOptions.RenderAttributes)
		{
		}

		protected override ParamDefinition[] Inputs => inputs;
		protected override ParamDefinition[] Outputs => outputs;

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			int index = 0;
			// Each read looks up the Name stored at the counter's position, so this first read
			// must stay the render entry. If it fails, the solve stops before any output is set.
			if (!TryGetData<GH_ObjectRender>(DA, inputs[index++].Param.Name, out GH_ObjectRender ghRender))
				return;
			TryGetData<GH_ObjectRenderMaterial>(DA, inputs[index++].Param.Name, out GH_ObjectRenderMaterial ghRenderMaterial);
			// Nullable booleans separate an empty input (null) from an explicit false, so only
			// values actually supplied override the incoming flags below.
			TryGetData<bool>(DA, inputs[index++].Param.Name, out bool? castShadows);
			TryGetData<bool>(DA, inputs[index++].Param.Name, out bool? receiveShadows);
			TryGetData<GH_MeshingParameters>(DA, inputs[index++].Param.Name, out GH_MeshingParameters ghParams);

			// When no render value arrives, ghRender is null and a default attributes object is
			// used instead. The overrides below then start from defaults rather than from an
			// upstream object's settings.
			var ghObjectRenderAttributes = ghRender?.ToAttributes() ?? new GH_ObjectRender.Attributes();

			// Null means the input was left empty, so the material already held by the attributes
			// is kept.
			if (ghRenderMaterial != null)
				ghObjectRenderAttributes.Material = ghRenderMaterial;

			if (castShadows.HasValue)
				ghObjectRenderAttributes.CastsShadows = castShadows;

			if (receiveShadows.HasValue)
				ghObjectRenderAttributes.ReceivesShadows = receiveShadows;

			if (ghParams != null)
				ghObjectRenderAttributes.MeshingParameters = ghParams;

			int i = 0;
			// Values are handed over as delegates evaluated by TrySetData. The first output
			// repacks the merged attributes: an upstream render with CastsShadows false and Cs set
			// to true comes out true here and on the Cs output.
			TrySetData<IGH_Goo>(DA, outputs[i++].Param.Name, () => ghObjectRenderAttributes.ToGoo());
			TrySetData<GH_ObjectRenderMaterial>(DA, outputs[i++].Param.Name, () => ghObjectRenderAttributes.Material);
			TrySetData(DA, outputs[i++].Param.Name, () => ghObjectRenderAttributes.CastsShadows); //Casts shadows
			TrySetData(DA, outputs[i++].Param.Name, () => ghObjectRenderAttributes.ReceivesShadows); //Receives shadows
			TrySetData<GH_MeshingParameters>(DA, outputs[i++].Param.Name, () => ghObjectRenderAttributes.MeshingParameters);
		}
	}
}
