/*
 * Lists the non-deleted linetypes of the active Rhino document whose names pass the Name input
 * filter, and recomputes when the linetype table changes. SolveInstance reads the filter string
 * and the Name parameter, filters the document's Linetypes table and outputs one model reference
 * per match. AddModelHandlers and RemoveModelHandlers attach and detach LinetypeTableEvent. That
 * handler requests a refresh only when the changed linetype's old or new state passes a current
 * filter, or for every relevant change when the Name input is empty.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using System;
using System.Drawing;
using System.Linq;
using IOComponents.Rhinoceros.Query;

namespace IOComponents.Rhinoceros.Query {

    /// <inheritdoc />
    public class QueryModelLinetypes : QueryModelComponent {
        /// <summary>
        /// The Name input defaults to "*", so a filter string is available even when nothing is
        /// connected.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition (new Param_MatchText () {
                Name = "Name",
                NickName = "N",
                Description = "An optional linetype name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            }.SetDefaultValue ("*"), ZuiComponent.ParamRelevance.Binding),
        };

        /// <summary>
        /// List access puts every matching linetype into one output list.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
            new ParamDefinition (new Param_ModelLinetype () {
                Name = "Linetypes",
                NickName = "L",
                Description = "The resultant list of available linetypes in the model.",
                Access = GH_ParamAccess.list
            }, ZuiComponent.ParamRelevance.Binding),
        };

        /// <inheritdoc />
        public override Guid ComponentGuid => new Guid ("{7E266319-A439-481E-AFA5-DAA09AB97417}");

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <inheritdoc />
        protected override Bitmap Icon => BitmapExtension.LoadSVG ("QueryLinetype");

        /// <inheritdoc />
        public QueryModelLinetypes () : base ("Query Model Linetypes", "Linetypes", "Query a Rhino document for all available linetypes", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

        /// <inheritdoc />
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc />
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc />
        protected override void SolveInstance (IGH_DataAccess DA) {
            // A missing active document leaves the output unset.
            var document = Instances.ActiveRhinoDoc;
            if (document == null) return;

            // i indexes inputs in order, so TryGetData looks up each parameter by its name.
            var i = 0;
            // Parameter: Name
            if (!TryGetData (DA, inputs[i++].Param.Name, out string nameFilter)) return;

            // Input 0 is the Name parameter, whose chosen matching method PassFilter applies.
            var nameFilterParam = Params.Input[0] as Param_MatchText;

            // Deleted entries are skipped, enumeration happens inside SetDataList, and each match
            // is wrapped by document and Id.
            DA.SetDataList (0, document.Linetypes
                .Where (x => !x.IsDeleted && PassFilter (x, nameFilter, nameFilterParam))
                .TakeWhileIsNotEscapeKeyDown (this, 2)
                .Select (x => new GH_ModelLinetype (document, x.Id)));
        }

        /// <inheritdoc />
        protected override void AddModelHandlers () {
            base.AddModelHandlers ();
            // The base class subscribes first; unsubscribing below mirrors that order.
            RhinoDoc.LinetypeTableEvent += LinetypeTableEvent;
        }

        /// <inheritdoc />
        protected override void RemoveModelHandlers () {
            RhinoDoc.LinetypeTableEvent -= LinetypeTableEvent;
            base.RemoveModelHandlers ();
        }

        private void LinetypeTableEvent (object sender, LinetypeTableEventArgs e) {

            // Only event types whose enum value is at or below Modified are handled.
            if (e.EventType > LinetypeTableEventType.Modified) return;
            if (!IsRelevantDocument (e.Document)) return;

            var nameParam = Params.Input[0] as Param_MatchText;
            var structure = nameParam.VolatileData;

            // Empty filter data means every relevant change refreshes the component.
            if (!structure.IsEmpty) {
                foreach (GH_String data in structure.AllData (true)) {

                    // Testing the old state catches renames out of a match: "Dash" renamed to
                    // "Solid" under filter "Da*" passes only on the old state.
                    if (
                        PassFilter (e.NewState, data.Value, nameParam) ||
                        PassFilter (e.OldState, data.Value, nameParam)) {

                        // A single refresh covers the event, so the handler returns at once.
                        DocumentModified (e.Document);
                        return;
                    }
                }
            } else {
                DocumentModified (e.Document);
            }
        }
    }
}
