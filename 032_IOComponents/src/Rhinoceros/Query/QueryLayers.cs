/*
 * Lists the layers of the current Rhino document that are not deleted and pass an optional name
 * filter, and recomputes when the layer table changes. SolveInstance filters document.Layers
 * through PassFilter inside a synchronized manifest scope and writes the results to the single
 * list output. LayerTableEvent, subscribed in AddModelHandlers, ignores events during the Blank
 * phase, event types after Modified, events from irrelevant documents, and changes to reference
 * layers. Any other change calls DocumentModified when there is no filter or when the layer's new
 * or old state matches a filter value.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;

namespace IOComponents.Rhinoceros.Query
{
	public sealed class QueryLayers : QueryContent
	{
		#region Interface

		private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
		{
			new ZuiComponent.ParamDefinition(new Param_MatchText() { Name = "Name", NickName = "N", Description = "Name filter. Right-click on this parameter to set the matching method.", Optional = true }),
		};

		private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
		{
			new ZuiComponent.ParamDefinition(new Param_ModelLayer() { Name = "Layers", NickName = "L", Description = "The resultant list of available layers in the model.", Access = GH_ParamAccess.list, ExpireOnChange = null }),
		};

		#endregion
		#region ModuleInfo

		public override Guid ComponentGuid => new Guid("{1778F81A-DBAB-422C-9D84-98A5F6D260FB}");
		public override GH_Exposure Exposure => GH_Exposure.primary;

		#endregion

		#region Graphics

		protected override Bitmap Icon => IOComponents.Properties.Resources.QueryLayers_24x24;

		#endregion

		public QueryLayers()
			: base("Query Model Layers", "Layers", "Query a Rhino document for all available layers", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
		{ }

		#region ZuiComponentI<Q>

		protected override ZuiComponent.ParamDefinition[] Inputs => inputs;
		protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			if (CurrentDocument is not Rhino.RhinoDoc document)
				return;

			{
				var i = 0;
				// inputs is read in declaration order through i; a missing name ends the solution
				// with no output.
				if (!TryGetData<string>(DA, inputs[i++].Param.Name, out var name))
					return;

				var param = Params.Input[0] as Param_MatchText;
				// The query below is lazy, so filtering actually runs during SetDataList, inside
				// this scope.
				using var scope = ModelManifest.SynchronizedScope(ExpireOnModelEvent);

				var modelComponents = Enumerable
					.Where(document.Layers, x => !x.IsDeleted && PassFilter(x, name, param))
					.Select(x => (ModelLayer)x)
					;

				DA.SetDataList(0, modelComponents.TakeWhileIsNotEscapeKeyDown(this));
			}
		}
		#endregion

		#region EventHandlers

		protected override void AddModelHandlers()
		{
			base.AddModelHandlers();
			// This subscribes after the base handlers; RemoveModelHandlers undoes the steps in
			// reverse order.
			Rhino.RhinoDoc.LayerTableEvent += LayerTableEvent;
		}
		protected override void RemoveModelHandlers()
		{
			Rhino.RhinoDoc.LayerTableEvent -= LayerTableEvent;
			base.RemoveModelHandlers();
		}

		private void LayerTableEvent(object sender, Rhino.DocObjects.Tables.LayerTableEventArgs e)
		{
			if (Phase == GH_SolutionPhase.Blank)
				return;
			if (e.EventType > Rhino.DocObjects.Tables.LayerTableEventType.Modified)
				return;
			if (!IsRelevantDocument(e.Document, false))
				return;
			if (e.NewState?.IsReference == true || e.OldState?.IsReference == true)
				return;

			var param = Params.Input[0] as Param_MatchText;
			if (!param.VolatileData.IsEmpty)
			{
				foreach (var value in param.VolatileData.AllData(true).OfType<GH_String>())
				{
					// OldState is null-checked before it is filtered, while NewState goes to
					// PassFilter as is. When the old state passes, a layer renamed away from a
					// matching name, for example from "Walls" to "Doors" under a "Walls" filter,
					// still recomputes.
					if (PassFilter(e.NewState, value.Value, param) ||
						(e.OldState is not null && PassFilter(e.OldState, value.Value, param)))
					{
						DocumentModified(e.Document);
						break;
					}
				}
			}
			else
			{
				// With an empty filter every layer is listed, so any relevant change recomputes.
				DocumentModified(e.Document);
			}
		}
		#endregion
	}
}
