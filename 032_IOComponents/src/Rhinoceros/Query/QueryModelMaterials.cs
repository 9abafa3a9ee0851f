/*
 * Lists the active Rhino document's render materials whose names pass the Name filter, and
 * re-solves when a relevant render material changes. SolveInstance reads the Name text, filters
 * document.RenderMaterials through PassFilter using the matching method set on the Name parameter,
 * and wraps each match as a GH_ModelRenderMaterial built from the document and the material Id.
 * AddModelHandlers subscribes four static RenderContent events, and RemoveModelHandlers
 * unsubscribes them in reverse order. Every event passes new and/or old content to
 * RenderContentTableEvent, which expires the solution only when that content could change the
 * output list.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Query
{
	public class QueryModelMaterials : QueryModelComponent
	{
		private static readonly ParamDefinition[] inputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_MatchText
			{
				Name = "Name",
				NickName = "N",
				Description = "An optional material name filter. Right-click on this parameter to set the matching method.",
				Optional = true,
			}.SetDefaultValue("*"), ParamRelevance.Binding),
		};

		private static readonly ParamDefinition[] outputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ModelRenderMaterial
			{
				Name = "Materials",
				NickName = "M",
				Description = "The resultant list of available materials in the model.",
				Access = GH_ParamAccess.list,
			}, ParamRelevance.Binding),
		};

		public override Guid ComponentGuid => new Guid("{B4804676-05F8-4EDD-80AC-7C7227066A6B}");
		public override GH_Exposure Exposure => GH_Exposure.primary;
		protected override Bitmap Icon => BitmapExtension.LoadSVG("QueryMaterials");

		public QueryModelMaterials()
			: base(
				  name: "Query Model Materials",
				  nickname: "Materials",
				  description: "Query a Rhino document for all available render materials",
				  category: ModuleOptions.ComponentsCategory,
				  subcategory: "Render")
		{ }

		protected override ParamDefinition[] Inputs => inputs;
		protected override ParamDefinition[] Outputs => outputs;

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			// With no active Rhino document the solve returns before setting any output.
			if (Instances.ActiveRhinoDoc is not RhinoDoc document)
				return;

			var i = 0;

			if (!TryGetData(DA, inputs[i++].Param.Name, out string name))
				return;

			// The cast gives PassFilter the matching method chosen on the Name parameter, not just
			// the text.
			var nameParam = Params.Input[0] as Param_MatchText;

			DA.SetDataList("Materials", document.RenderMaterials
				// Filter
				.Where(x => PassFilter(x, name, nameParam))
				// Infinite loop prevention
				.TakeWhileIsNotEscapeKeyDown(this)
				// Conversion
				.Select(x => new GH_ModelRenderMaterial(document, x.Id)));
		}

		protected override void AddModelHandlers()
		{
			base.AddModelHandlers();

			// These events are static, so they fire for content in any document;
			// RenderContentTableEvent checks the document first.
			RenderContent.ContentAdded += RenderContentAdded;
			RenderContent.ContentDeleting += RenderContentDeleting;
			RenderContent.ContentReplaced += RenderContentReplaced;
			RenderContent.ContentChanged += RenderContentChanged;
		}

		protected override void RemoveModelHandlers()
		{
			RenderContent.ContentChanged -= RenderContentChanged;
			RenderContent.ContentReplaced -= RenderContentReplaced;
			RenderContent.ContentDeleting -= RenderContentDeleting;
			RenderContent.ContentAdded -= RenderContentAdded;

			base.RemoveModelHandlers();
		}

		private void RenderContentAdded(object sender, RenderContentEventArgs e)
		{
			RenderContentTableEvent(e.Document, e.Content, null);
		}

		private void RenderContentDeleting(object sender, RenderContentEventArgs e)
		{
			// Deleted content is passed only as old content, so the filter is tested against the
			// name it still has.
			RenderContentTableEvent(e.Document, null, e.Content);
		}

		private void RenderContentReplaced(object sender, RenderContentEventArgs e)
		{
			RenderContentTableEvent(e.Document, e.Content, null);
		}

		private void RenderContentChanged(object sender, RenderContentChangedEventArgs e)
		{
			// A change passes both contents, so a rename into or out of the filter expires the
			// solution either way.
			RenderContentTableEvent(e.Document, e.Content, e.OldContent);
		}

		private void RenderContentTableEvent(RhinoDoc document, RenderContent newContent, RenderContent oldContent)
		{
			if (!IsRelevantDocument(document))
				return;

			// Null passes this test: a delete has null new content, and only the old content is
			// then checked.
			if (newContent is not null and not RenderMaterial)
				return;

			if (oldContent is not null and not RenderMaterial)
				return;

			var nameParam = Params.Input[0] as Param_MatchText;
			// VolatileData holds the Name values from the last solve, so events are judged against
			// the filter currently in use.
			var nameData = nameParam.VolatileData;

			if (!nameData.IsEmpty)
			{
				// Only GH_String items are tested, and AllData(true) skips null entries.
				foreach (var goo in nameData.AllData(true).OfType<GH_String>())
				{
					if (PassFilter(newContent, goo.Value, nameParam) ||
						PassFilter(oldContent, goo.Value, nameParam))
					{
						DocumentModified(document);
						// One match is enough; breaking keeps DocumentModified to one call per
						// event.
						break;
					}
				}
			}
			else
			{
				// With no Name data the filter is unknown, so any material change in the document
				// expires the solution.
				DocumentModified(document);
			}
		}
	}
}
