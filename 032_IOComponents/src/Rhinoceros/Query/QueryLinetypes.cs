/*
 * Lists the linetypes of the current Rhino document that are not deleted, pass an optional name
 * filter and, when one is supplied, a scaling-style filter. The built-in Continuous linetype is
 * put at the head of that list. SolveInstance reads both inputs in declaration order and builds a
 * lazy query inside a synchronized manifest scope, then writes it to the single list output.
 * VariableParameterMaintenance gives the scaling-style integer input its named choices.
 * LinetypeTableEvent applies the same relevance rules as the other query components before calling
 * DocumentModified. The component menu gains the linetype parameter's document items.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Params;

namespace IOComponents.Rhinoceros.Query
{
	public sealed class QueryLinetypes : QueryContent
	{
		#region Interface

		private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
		{
			new ZuiComponent.ParamDefinition(new Param_MatchText() { Name = "Name", NickName = "N", Description = "Name filter. Right-click on this parameter to set the matching method.", Optional = true }),
			new ZuiComponent.ParamDefinition(new Param_Integer() { Name = "Scaling Style", NickName = "Ss", Description = $"Scaling Style Filter: \r\n{DisplayScalingStyle.Drafting:D}) Drafting (Segments are scaled acording to the viewport scale)\r\n{DisplayScalingStyle.Model:D}) Model (No scaling is applied to the segments)", Optional = true}, ZuiComponent.ParamRelevance.Primary),
		};

		private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
		{
			new ZuiComponent.ParamDefinition(new Param_ModelLinetype() { Name = "Linetypes", NickName = "L", Description = "The resultant list of available linetypes in the model.", Access = GH_ParamAccess.list, ExpireOnChange = null }),
		};

		#endregion
		#region ModuleInfo

		public override Guid ComponentGuid => new Guid("{7E266319-A439-481E-AFA5-DAA09AB97417}");
		public override GH_Exposure Exposure => GH_Exposure.primary;

		#endregion

		#region Graphics

		protected override Bitmap Icon => BitmapExtension.LoadSVG("QueryLinetype");

		#endregion

		public QueryLinetypes()
			: base("Query Model Linetypes", "Linetypes", "Query a Rhino document for all available linetypes", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
		{ }

		#region ZuiComponentI<Q>

		protected override ZuiComponent.ParamDefinition[] Inputs => inputs;
		protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

		public override void VariableParameterMaintenance()
		{
			base.VariableParameterMaintenance();

			// The input is found by name rather than by position, and nothing is done if it is
			// absent.
			if (Params.IndexOfInputParam("Scaling Style") is var index and >= 0)
			{
				if (Params.Input[index] is Param_Integer param_Integer)
				{
					// The named values are cleared first so that repeated maintenance calls do not
					// add duplicate "Drafting" and "Model" entries.
					param_Integer.ClearNamedValues();
					param_Integer.AddNamedValue("Drafting", (int)DisplayScalingStyle.Drafting);
					param_Integer.AddNamedValue("Model", (int)DisplayScalingStyle.Model);
				}
			}
		}
		protected override void SolveInstance(IGH_DataAccess DA)
		{
			if (CurrentDocument is not Rhino.RhinoDoc document)
				return;

			{
				var i = 0;
				if (!TryGetData<string>(DA, inputs[i++].Param.Name, out var name))
					return;
				// The result is ignored because this input is optional; the null test on
				// scalingScale below decides whether filtering applies.
				TryGetData<DisplayScalingStyle>(DA, inputs[i++].Param.Name, out var scalingScale);

				var param = Params.Input[0] as Param_MatchText;
				using var scope = ModelManifest.SynchronizedScope(ExpireOnModelEvent);

				//	first, unshaped list of linetypes
				var modelComponents = Enumerable
					.Where(document.Linetypes, x => !x.IsDeleted && PassFilter(x, name, param))
					.Select(x => (ModelLinetype)x)
					;

				//	filter on scaling style, if requested
				if (scalingScale is not null)
					modelComponents = modelComponents.Where(x => x.ScalingStyle == scalingScale);

				//	insert Continuous linetype at the beginning of the list
				if (PassFilter(ModelLinetype.Continuous, name, param))
					modelComponents = Enumerable.Prepend(modelComponents, ModelLinetype.Continuous);

				// Nothing is enumerated until SetDataList runs, so every filter above takes effect
				// here, inside the scope.
				DA.SetDataList(0, modelComponents.TakeWhileIsNotEscapeKeyDown(this));
			}
		}
		#endregion

		#region EventHandlers

		protected override void AddModelHandlers()
		{
			base.AddModelHandlers();
			Rhino.RhinoDoc.LinetypeTableEvent += LinetypeTableEvent;
		}
		protected override void RemoveModelHandlers()
		{
			Rhino.RhinoDoc.LinetypeTableEvent -= LinetypeTableEvent;
			base.RemoveModelHandlers();
		}

		private void LinetypeTableEvent(object sender, Rhino.DocObjects.Tables.LinetypeTableEventArgs e)
		{
			if (Phase == GH_SolutionPhase.Blank)
				return;
			// Event types ordered after Modified in the enum are ignored.
			if (e.EventType > Rhino.DocObjects.Tables.LinetypeTableEventType.Modified)
				return;
			if (!IsRelevantDocument(e.Document, false))
				return;
			// A change involving a reference linetype, in either state, never triggers a
			// recompute.
			if (e.NewState?.IsReference == true || e.OldState?.IsReference == true)
				return;

			var param = Params.Input[0] as Param_MatchText;
			if (!param.VolatileData.IsEmpty)
			{
				foreach (var value in param.VolatileData.AllData(true).OfType<GH_String>())
				{
					// A match on either state is enough, so renaming a linetype into or out of the
					// filter both recompute; break limits this to one DocumentModified per event.
					if (PassFilter(e.NewState, value.Value, param) || PassFilter(e.OldState, value.Value, param))
					{
						DocumentModified(e.Document);
						break;
					}
				}
			}
			else
			{
				// With no filter values, every relevant linetype change recomputes.
				DocumentModified(e.Document);
			}
		}
		#endregion

		#region IGH_VariableParameterComponent

		protected override void AppendAdditionalComponentMenuItems(System.Windows.Forms.ToolStripDropDown menu)
		{
			base.AppendAdditionalComponentMenuItems(menu);

			// The linetype parameter's document menu items are added after the base component
			// items.
			Param_ModelLinetype.AppendDocumentMenuItems(menu);
		}
		#endregion
	}
}
