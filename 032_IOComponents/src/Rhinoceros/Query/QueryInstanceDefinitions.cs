/*
 * Lists the block definitions of the current Rhino document that are not deleted and pass an
 * optional name filter, and keeps that list current by listening to Rhino document events.
 * SolveInstance reads the filter, queries document.InstanceDefinitions inside a synchronized
 * manifest scope, and writes the results to the single list output. AddModelHandlers subscribes
 * the two Rhino events, and RemoveModelHandlers unsubscribes them in reverse order. The handlers
 * call DocumentModified only when a change could alter the output: a definition whose old or new
 * state matches a filter value, or an edit to geometry owned by a definition already in the
 * output.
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
	public sealed class QueryInstanceDefinitions : QueryContent
	{
		#region Interface

		/// <summary>
		/// SolveInstance looks this input up by its Name, so renaming it changes which value
		/// TryGetData reads.
		/// </summary>
		private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
		{
			new ZuiComponent.ParamDefinition(new Param_MatchText() { Name = "Name", NickName = "N", Description = "Name filter. Right-click on this parameter to set the matching method.", Optional = true }),
		};

		private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
		{
			new ZuiComponent.ParamDefinition(new Param_ModelInstanceDefinition() { Name = "Block Definitions", NickName = "Bd", Description = "The resultant list of available block definitions in the model.", Access = GH_ParamAccess.list, ExpireOnChange = null }),
		};

		#endregion

		#region ModuleInfo

		public override Guid ComponentGuid => new Guid("{960a32ab-3e64-4075-855d-df701ee924e7}");
		public override GH_Exposure Exposure => GH_Exposure.tertiary;

		#endregion

		#region Graphics

		protected override Bitmap Icon => BitmapExtension.LoadSVG("QueryBlockDefinitions");

		#endregion

		public QueryInstanceDefinitions()
			: base("Query Model Block Definitions", "Block Definitions", "Query a Rhino document for all available block definitions", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
		{
			Hidden = true;
		}

		#region ZuiComponentI<Q>

		protected override ZuiComponent.ParamDefinition[] Inputs => inputs;
		protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			// Without a Rhino document there is nothing to query, so the component returns before
			// writing any output.
			if (CurrentDocument is not Rhino.RhinoDoc document)
				return;

			{
				var i = 0;
				// i walks the inputs array in declaration order, so each read must follow the
				// order of inputs; a false result ends the solution with no output.
				if (!TryGetData<string>(DA, inputs[i++].Param.Name, out var name))
					return;

				// PassFilter receives the parameter itself so it can apply the matching method set
				// on it.
				var param = Params.Input[0] as Param_MatchText;
				using var scope = ModelManifest.SynchronizedScope(ExpireOnModelEvent);

				// The query is lazy: filtering and casting run only when SetDataList enumerates
				// it, which still happens inside the scope opened above.
				var modelComponents = Enumerable
					.Where(document.InstanceDefinitions, x => !x.IsDeleted && PassFilter(x, name, param))
					.Select(x => (ModelInstanceDefinition)x)
					;

				DA.SetDataList(0, modelComponents.TakeWhileIsNotEscapeKeyDown(this));
			}
		}
		#endregion

		#region EventHandlers

		protected override void AddModelHandlers()
		{
			// The base handlers are added first and removed last, so this class's subscriptions
			// sit inside the base ones.
			base.AddModelHandlers();
			Rhino.RhinoDoc.InstanceDefinitionTableEvent += InstanceDefinitionTableEvent;
			Rhino.RhinoDoc.ModifyObjectAttributes += OnObjectAttributesModified;
		}
		protected override void RemoveModelHandlers()
		{
			Rhino.RhinoDoc.ModifyObjectAttributes -= OnObjectAttributesModified;
			Rhino.RhinoDoc.InstanceDefinitionTableEvent -= InstanceDefinitionTableEvent;
			base.RemoveModelHandlers();
		}

		private void OnObjectAttributesModified(object sender, Rhino.DocObjects.RhinoModifyObjectAttributesEventArgs e)
		{
			// Only objects that belong to a definition's geometry can change a listed definition.
			if (!e.RhinoObject.IsInstanceDefinitionGeometry)
				return;

			if (!IsRelevantDocument(e.Document, false))
				return;

			// This checks the output from the last solution, so an edited object triggers a
			// recompute only if a definition already listed contains it; break ensures
			// DocumentModified runs at most once per event.
			foreach (var instanceDefinition in Params.Output[0].VolatileData.AllData(true).OfType<ModelInstanceDefinition>())
			{
				if (instanceDefinition?.Objects.Select(x => x.Id).Any(x => x == e.RhinoObject.Id) == true)
				{
					DocumentModified(e.Document);
					break;
				}
			}
		}

		private void InstanceDefinitionTableEvent(object sender, Rhino.DocObjects.Tables.InstanceDefinitionTableEventArgs e)
		{
			if (Phase == GH_SolutionPhase.Blank)
				return;
			// This relies on the numeric order of the event type enum: every type after Modified
			// is ignored.
			if (e.EventType > Rhino.DocObjects.Tables.InstanceDefinitionTableEventType.Modified)
				return;
			if (!IsRelevantDocument(e.Document, false))
				return;
			// A change to a definition flagged as a reference, in either its old or new state,
			// never triggers a recompute.
			if (e.NewState?.IsReference == true || e.OldState?.IsReference == true)
				return;

			var param = Params.Input[0] as Param_MatchText;
			// With filter values present, a change counts only if its new or old state passes one
			// of them, so a rename from "Chair" to "Table" under a filter that matches "Chair"
			// still recomputes through OldState. With no filter values, every change recomputes.
			if (!param.VolatileData.IsEmpty)
			{
				foreach (var value in param.VolatileData.AllData(true).OfType<GH_String>())
				{
					if (PassFilter(e.NewState, value.Value, param) || PassFilter(e.OldState, value.Value, param))
					{
						DocumentModified(e.Document);
						break;
					}
				}
			}
			else
			{
				DocumentModified(e.Document);
			}
		}
		#endregion
	}
}
