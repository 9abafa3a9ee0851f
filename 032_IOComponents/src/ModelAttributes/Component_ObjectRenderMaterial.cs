/*
 * Builds or edits an object's render material assignment. An optional incoming material value is
 * unpacked, and its source and model material are replaced when those inputs are given. The merged
 * result is then validated and emitted whole and per field. The source is checked against
 * ObjectMaterialSource only after merging. An undefined value, whether from the input or carried
 * by the incoming object, stops the solve with a warning and no outputs. The input and output
 * tables are parallel static arrays read by position.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

using Rhino.DocObjects;


namespace IOComponents.ModelAttributes
{
	public class Component_ObjectRenderMaterial : ZuiComponent
	{
		static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("RenderMaterialAttribute");

		static readonly ParamDefinition[] inputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ObjectRenderMaterial(){Name="Object Material", NickName="Om", Description="Object Render Material", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer(){Name="Source", NickName="S", Description="Material Source:\r\n"+
			$"{ObjectMaterialSource.MaterialFromLayer:D}) By Layer\r\n" +
            $"{ObjectMaterialSource.MaterialFromObject:D}) By Object\r\n"+
            $"{ObjectMaterialSource.MaterialFromParent:D}) By Parent",
                Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_ModelRenderMaterial(){Name="Material", NickName="M", Description="Model Material", Optional = true }, ParamRelevance.Primary),

		};

		static readonly ParamDefinition[] outputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ObjectRenderMaterial(){Name="Object Material", NickName="Om", Description="Object Render Material" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Integer(){Name="Source", NickName="S", Description="Material Source:\r\n"+
			$"{ObjectMaterialSource.MaterialFromLayer:D}) By Layer\r\n" +
            $"{ObjectMaterialSource.MaterialFromObject:D}) By Object\r\n"+
            $"{ObjectMaterialSource.MaterialFromParent:D}) By Parent"}, ParamRelevance.Primary),

			new ParamDefinition(new Param_ModelRenderMaterial(){Name="Material", NickName="M", Description="Model Material" }, ParamRelevance.Primary),

		};


		public override GH_Exposure Exposure => GH_Exposure.quarternary;
		public override Guid ComponentGuid => new Guid("{2846E179-728A-4146-B0CE-A33E7D591873}");

		protected override Bitmap Icon => _icon24x24;

		public Component_ObjectRenderMaterial()
		  : base("Render Material", "Object Material", "Object render material attributes", ModuleOptions.ComponentsCategory, ModuleOptions.RenderAttributes)
		{
		}

		protected override ParamDefinition[] Inputs => inputs;
		protected override ParamDefinition[] Outputs => outputs;

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			int index = 0;
			// Failing to read this first entry ends the solve early. A null result instead falls
			// back to default attributes below.
			if (!TryGetData<GH_ObjectRenderMaterial>(DA, inputs[index++].Param.Name, out GH_ObjectRenderMaterial ghRenderMaterial))
				return;

			// A null source means the input was left empty, so the source already held by the
			// attributes is kept.
			TryGetData<ObjectMaterialSource>(DA, inputs[index++].Param.Name, out ObjectMaterialSource? source);
			TryGetData<GH_ModelRenderMaterial>(DA, inputs[index++].Param.Name, out GH_ModelRenderMaterial value);


			var attributes = ghRenderMaterial?.ToAttributes() ?? new GH_ObjectRenderMaterial.Attributes();

			if (source != null)
				attributes.Source = source.Value;

			if (value != null)
				attributes.Value = value;

			// IsDefined tests the merged value, not just the input. An integer with no matching
			// ObjectMaterialSource member triggers the warning, and nothing is written to any
			// output.
			if (!Enum.IsDefined(typeof(ObjectMaterialSource), attributes.Source))
			{
				AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{attributes.Source}' is not a valid material source value");
				return;
			}

			int i = 0;
			// Reached only with a defined source. The first output repacks the merged attributes,
			// and the other two echo the same source and material values.
			TrySetData<IGH_Goo>(DA, outputs[i++].Param.Name, () => attributes.ToGoo());
			TrySetData<ObjectMaterialSource>(DA, outputs[i++].Param.Name, () => attributes.Source);
			TrySetData<GH_ModelRenderMaterial>(DA, outputs[i++].Param.Name, () => attributes.Value);
		}


	}
}
