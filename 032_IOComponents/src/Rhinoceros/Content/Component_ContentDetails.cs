/*
 * Reports details about one piece of Rhino model content. It gives the cache that tracks the
 * content, whether it is cached, the content the active document currently holds under the same
 * id, whether the input is referenced data, and its id, path and attribute lines. SolveInstance
 * resolves the content's runtime id in the active document through FindId. It then writes the
 * outputs by a running index, so their order must match the outputs array.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using IOComponents.Rhinoceros.Cache;

namespace IOComponents.Rhinoceros.Content
{
	public class Component_ContentDetails : ZuiComponent
	{
		public override GH_Exposure Exposure => GH_Exposure.primary;

		public override Guid ComponentGuid => new Guid("ed9fbfde-1a0d-4469-a03f-feb54ac3e5cf");

		protected override Bitmap Icon => Properties.Resources.ReferenceDetails_24x24;

		static readonly ParamDefinition[] inputs =
		{
			new ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelContent()
			{
				Name = "Content", NickName = "C",
				Description = "The Rhino model content"
			}, ParamRelevance.Binding),
		};

		/// <summary>
		/// SolveInstance fills these by position, so reordering or inserting entries shifts which
		/// value lands in which output.
		/// </summary>
		static readonly ParamDefinition[] outputs =
		{
			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String()
			{
				Name = "Cache Name", NickName = "Cn",
				Description = "Cache that contains this content."
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean()
			{
				Name = "Cached", NickName = "Cd",
				Description = "Whether or not input content is cached."
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelContent()
			{
				Name = "Content", NickName = "C",
				Description = "Not the input content but the actual content in the model under this Id"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean()
			{
				Name = "Referenced", NickName = "Rd",
				Description = "Whether or not input content is the actual referenced content."
			}, ParamRelevance.Secondary),

			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Guid()
			{
				Name = "Id", NickName = "Id",
				Description = "The Rhino content Id"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String()
			{
				Name = "Path", NickName = "P",
				Description = "The content full path name\r\nUsing \"Root::Parent::Name\" schema"
			}, ParamRelevance.Primary),

			new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String()
			{
				Name = "Attributes", NickName = "A",
				Access = GH_ParamAccess.list,
				Description = "The content attributes",
			}, ParamRelevance.Primary),
		};

		public Component_ContentDetails()
		  : base("Content Details", "Details",
				"Retrieve some details about Rhino content elements.",
				ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
		{
		}

		protected override ParamDefinition[] Inputs => inputs;

		protected override ParamDefinition[] Outputs => outputs;

		/// <summary>
		/// Tries the document manifest, then render content, then views, and stops at the first
		/// lookup that is not null; returns null when none match.
		/// </summary>
		static object FindId(RhinoDoc document, Guid id)
		{
			object obj = document.Manifest.FindId(id);
			if (obj is null)
				obj = RenderContent.FromId(document, id);
			if (obj is null)
				obj = document.Views.Find(id);
			return obj;
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			int input = 0;

			if (!TryGetData(DA, inputs[input++].Param.Name, out ModelContent modelContent)) return;

			if (modelContent is null) return;

			// Running index into outputs; each TrySetData call consumes the next slot.
			int output = 0;

			// Computed before the document lookup so it is still reported when there is no active
			// document or runtime id.
			bool referenced = Grasshopper.Kernel.Types.GH_GooExtensions.IsReferencedData(modelContent);

			var document = Grasshopper.Instances.ActiveRhinoDoc;
			// When there is no document or runtime id, the else branch adds 3 to skip the cache
			// name, cached and content outputs, leaving them unset.
			if (document is not null && modelContent.RuntimeId(document) is Guid id)
			{
				// Cache details are filled only when an object is found and it has tracking info.
				if (FindId(document, id) is object obj && ModelContentTracking.TryGetTrackInfo(obj, out var trackInfo))
				{
					// A cache name that fails the component-name check is reported as an empty
					// string.
					TrySetData(DA, outputs[output++].Param.Name, () => ModelComponent.IsValidComponentName(trackInfo.CacheName) ? trackInfo.CacheName : string.Empty);
					TrySetData(DA, outputs[output++].Param.Name, () => true);
				}
				else
				{
					// Sets null and false here.
					TrySetData(DA, outputs[output++].Param.Name, () => default(string));
					TrySetData(DA, outputs[output++].Param.Name, () => default(bool));
				}

				// The using variable lives to the end of this if block, so synchronised content is
				// enabled while FromId runs.
				using var _ = ModelManifest.EnableSynchronisedContent(true);
				TrySetData(DA, outputs[output++].Param.Name, () => ModelContent.FromId(document, id));
			}
			else
				output += 3;

			TrySetData(DA, outputs[output++].Param.Name, () => referenced);
			TrySetData(DA, outputs[output++].Param.Name, () => modelContent.Id);
			TrySetData(DA, outputs[output++].Param.Name, () => modelContent.Path);
			// Splits the details text on the newline without dropping empty entries and trims each
			// line, so "A" + NewLine + "  B" becomes ["A", "B"].
			TrySetDataList(DA, outputs[output++].Param.Name, () => modelContent.ToDetails().Split([Environment.NewLine], StringSplitOptions.None).Select(x => x.Trim()));
		}
	}
}
