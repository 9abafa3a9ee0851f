/*
 * Builds or edits an object's visibility attributes. An optional incoming visibility value is
 * unpacked, its hidden and locked flags and page layout are replaced when supplied, and the merged
 * result is emitted whole and per field. Nullable flags keep an empty input distinct from an
 * explicit false, so unset inputs leave the incoming values untouched. The static input and output
 * tables are read strictly in array order, pairing each position with the type requested for it.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;

namespace IOComponents.ModelAttributes
{
	public class Component_ObjectVisibilityAttributes : ZuiComponent
	{
		static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("VisibilityAttribute");

		/// <summary>
		/// Every input is optional. The Binding entry supplies the whole visibility value, and the
		/// later entries override single fields of it.
		/// </summary>
		static readonly ParamDefinition[] inputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ObjectVisibility(){Name="Visibility", NickName="V", Description="Visibility", Optional = true }, ParamRelevance.Binding),
			new ParamDefinition(new Param_Boolean(){Name="Hidden", NickName="H", Description="Hidden", Optional = true}, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean(){Name="Locked", NickName="L", Description="Locked", Optional = true }, ParamRelevance.Primary),
			new ParamDefinition(new Param_PageLayout(){Name="Page", NickName="P", Description="Page layout", Optional = true }, ParamRelevance.Secondary),
		};

		static readonly ParamDefinition[] outputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ObjectVisibility(){Name="Visibility", NickName="V", Description="Visibility" }, ParamRelevance.Binding),
			new ParamDefinition(new Param_Boolean(){Name="Hidden", NickName="H", Description="Hidden" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_Boolean(){Name="Locked", NickName="L", Description="Locked" }, ParamRelevance.Primary),
			new ParamDefinition(new Param_PageLayout(){Name="Page", NickName="P", Description="Page layout" }, ParamRelevance.Secondary),
		};

		public override GH_Exposure Exposure => GH_Exposure.quinary;
		public override Guid ComponentGuid => new Guid("{e5b96cc1-4843-4ef2-9a5f-f7eba9146d81}");

		protected override Bitmap Icon => _icon24x24;

		public Component_ObjectVisibilityAttributes()
		  : base("Visibility Attributes", "Visibility", "Object visibility attributes", ModuleOptions.ComponentsCategory, ModuleOptions.VisibilityAttributes)
		{
		}

		protected override ParamDefinition[] Inputs => inputs;
		protected override ParamDefinition[] Outputs => outputs;

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			int index = 0;
			// This first read must stay the visibility entry because the counter walks the array
			// in order. A failed read ends the solve with no outputs.
			if (!TryGetData<GH_ObjectVisibility>(DA, inputs[index++].Param.Name, out GH_ObjectVisibility ghVisibility))
				return;

			TryGetData<bool>(DA, inputs[index++].Param.Name, out bool? hidden);
			TryGetData<bool>(DA, inputs[index++].Param.Name, out bool? locked);
			TryGetData<GH_PageLayout>(DA, inputs[index++].Param.Name, out GH_PageLayout layout);

			// A null incoming value yields default attributes, so overrides below start from
			// defaults.
			var attributes = ghVisibility?.ToAttributes() ?? new GH_ObjectVisibility.Attributes();

			if (hidden.HasValue)
				attributes.Hidden = hidden;

			if (locked.HasValue)
				attributes.Locked = locked;

			// The page layout is stored in the Viewport field. The last output reads it back typed
			// as IGH_ModelViewport.
			if (layout != null)
				attributes.Viewport = layout;

			int i = 0;
			// Outputs follow the table order. Hidden and Locked reflect the merged values, so an
			// upstream Hidden true overridden by false reports false here.
			TrySetData<IGH_Goo>(DA, outputs[i++].Param.Name, () => attributes.ToGoo());
			TrySetData(DA, outputs[i++].Param.Name, () => attributes.Hidden);
			TrySetData(DA, outputs[i++].Param.Name, () => attributes.Locked);
			TrySetData<Grasshopper.Rhinoceros.Display.IGH_ModelViewport>(DA, outputs[i++].Param.Name, () => attributes.Viewport);

		}
	}
}
