/*
 * Lists the standard viewports of the active Rhino document's views whose names pass the Name
 * filter, and re-solves when views change. SolveInstance takes each view's main viewport, keeps
 * Standard ones, filters them by name and wraps each as a GH_ModelStandardViewport from the
 * document and viewport Id, handing the query to TrySetDataList as a lambda. Handlers on the
 * static RhinoView events are added after the base handlers and removed before them, in reverse
 * order.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.Display;

namespace IOComponents.Rhinoceros.Query
{
	public class QueryModelViewports : QueryModelComponent
	{
		private static readonly ParamDefinition[] inputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_MatchText
			{
				Name = "Name",
				NickName = "N",
				Description = "An optional viewport name filter. Right-click on this parameter to set the matching method.",
				Optional = true,
			}.SetDefaultValue("*"), ParamRelevance.Binding),
		};

		private static readonly ParamDefinition[] outputs = new ParamDefinition[]
		{
			new ParamDefinition(new Param_ModelStandardViewport
			{
				Name = "Viewports",
				NickName = "V",
				Description = "The resultant list of available model viewports",
				Access = GH_ParamAccess.list,
			}, ParamRelevance.Binding),
		};

		public override Guid ComponentGuid => new Guid("{0fee6d09-eed8-4b01-ae29-de1806683baf}");
		public override GH_Exposure Exposure => GH_Exposure.primary;
		protected override Bitmap Icon => BitmapExtension.LoadSVG("QueryViewports");

		public QueryModelViewports()
			: base(
				  name: "Query Viewports",
				  nickname: "Viewports",
				  description: "Query a Rhino document for all available viewports",
				  category: ModuleOptions.ComponentsCategory,
				  subcategory: ModuleOptions.ViewportsSubcategory)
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

			// This LINQ query is deferred; the view table is only read when the lambda given to
			// TrySetDataList enumerates it.
			var views = document.Views.Select(x => x.MainViewport);
			var nameParam = Params.Input[0] as Param_MatchText;

			TrySetDataList(DA, "Viewports", () => views
				// Filter
				.Where(x => x.ViewportType == ViewportType.Standard)
				.Where(x => PassFilter(x, name, nameParam))
				// Infinite loop prevention
				.TakeWhileIsNotEscapeKeyDown(this)
				// Conversion
				.Select(x => new GH_ModelStandardViewport(document, x.Id)));
		}

		protected override void AddModelHandlers()
		{
			base.AddModelHandlers();

			// One handler serves create, destroy and modify; rename has its own handler, since a
			// rename can drop a view from the filtered list.
			RhinoView.Create += ViewTableEvent;
			RhinoView.Destroy += ViewTableEvent;
			RhinoView.Modified += ViewTableEvent;
			RhinoView.Rename += ViewRenameEvent;
		}

		protected override void RemoveModelHandlers()
		{
			// Unsubscribing mirrors AddModelHandlers in reverse order.
			RhinoView.Rename -= ViewRenameEvent;
			RhinoView.Modified -= ViewTableEvent;
			RhinoView.Destroy -= ViewTableEvent;
			RhinoView.Create -= ViewTableEvent;

			base.RemoveModelHandlers();
		}

		private void ViewTableEvent(object sender, ViewEventArgs e)
		{
			// Events whose main viewport is not Standard cannot affect the output list.
			if (e.View.MainViewport.ViewportType != ViewportType.Standard)
				return;

			if (!IsRelevantDocument(e.View.Document))
				return;

			var nameParam = Params.Input[0] as Param_MatchText;
			// VolatileData holds the Name values from the last solve, so events are judged against
			// the filter currently in use.
			var nameData = nameParam.VolatileData;

			if (!nameData.IsEmpty)
			{
				// Only GH_String items are tested, and AllData(true) skips null entries; the first
				// match expires the solution and stops the loop.
				foreach (var goo in nameData.AllData(true).OfType<Grasshopper.Kernel.Types.GH_String>())
				{
					if (PassFilter(e.View, goo.Value, nameParam))
					{
						DocumentModified(e.View.Document);
						break;
					}
				}
			}
			else
			{
				// With no Name data the filter is unknown, so any standard view event in the
				// document expires the solution.
				DocumentModified(e.View.Document);
			}
		}

		private void ViewRenameEvent(object sender, ViewEventArgs e)
		{
			// The previous name is not known here, so any rename of a standard view expires it.
			if (e.View.MainViewport.ViewportType != ViewportType.Standard)
				return;

			if (!IsRelevantDocument(e.View.Document))
				return;

			DocumentModified(e.View.Document);
		}
	}
}
