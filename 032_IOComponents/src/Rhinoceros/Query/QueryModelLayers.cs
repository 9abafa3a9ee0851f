/*
 * Lists the non-deleted layers of the active Rhino document whose names pass the Name input
 * filter, and recomputes when the layer table changes. SolveInstance reads the filter and the Name
 * parameter, filters the document's Layers table and outputs one model reference per match.
 * AddModelHandlers and RemoveModelHandlers attach and detach LayerTableEvent. That handler
 * requests a refresh when the changed layer's new state, or its old state when one exists, passes
 * a current filter.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;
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
    public class QueryModelLayers : QueryModelComponent {
        /// <summary>
        /// Unlike the other query inputs, this one is given no default value.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition (new Param_MatchText () {
                Name = "Name",
                NickName = "N",
                Description = "An optional layer name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            }, ZuiComponent.ParamRelevance.Binding),
        };

        /// <summary>
        /// List access collects every matching layer into a single output list.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
            new ParamDefinition (new Param_ModelLayer () {
                Name = "Layers",
                NickName = "L",
                Description = "The resultant list of available layers in the model.",
                Access = GH_ParamAccess.list
            }, ZuiComponent.ParamRelevance.Binding),
        };

        /// <inheritdoc />
        public override Guid ComponentGuid => new Guid ("{1778F81A-DBAB-422C-9D84-98A5F6D260FB}");

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <inheritdoc />
        protected override Bitmap Icon => BitmapExtension.LoadSVG ("QueryLayers");

        /// <inheritdoc />
        public QueryModelLayers () : base ("Query Model Layers", "Layers", "Query a Rhino document for all available layers", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory) { }

        /// <inheritdoc />
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc />
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc />
        protected override void SolveInstance (IGH_DataAccess DA) {
            // Nothing is output when there is no active document.
            var document = Instances.ActiveRhinoDoc;
            if (document == null) return;

            var i = 0;
            // Parameter: Name
            if (!TryGetData (DA, inputs[i++].Param.Name, out string nameFilter)) return;

            // Input 0 is the Name parameter; PassFilter applies the matching method set on it.
            var nameFilterParam = Params.Input[0] as Param_MatchText;

            // Deleted layers are excluded, the query is deferred until SetDataList enumerates it,
            // and each layer becomes a reference from the document and its Id.
            DA.SetDataList (0, document.Layers
                .Where (x => !x.IsDeleted && PassFilter (x, nameFilter, nameFilterParam))
                .TakeWhileIsNotEscapeKeyDown (this, 2)
                .Select (x => new GH_ModelLayer (document, x.Id)));
        }

        /// <inheritdoc />
        protected override void AddModelHandlers () {
            base.AddModelHandlers ();
            // Base handlers are added first; removal below runs in reverse order.
            RhinoDoc.LayerTableEvent += LayerTableEvent;
        }

        /// <inheritdoc />
        protected override void RemoveModelHandlers () {
            RhinoDoc.LayerTableEvent -= LayerTableEvent;
            base.RemoveModelHandlers ();
        }

        private void LayerTableEvent (object sender, LayerTableEventArgs e) {

            // Event types with an enum value above Modified are ignored.
            if (e.EventType > LayerTableEventType.Modified) return;
            if (!IsRelevantDocument (e.Document)) return;

            var nameParam = Params.Input[0] as Param_MatchText;
            var structure = nameParam.VolatileData;

            // If the Name input holds no data, any relevant layer change causes a refresh.
            if (!structure.IsEmpty) {
                foreach (GH_String data in structure.AllData (true)) {

                    // OldState is checked for null before the old name is filtered, so an event
                    // without a previous state tests the new state only; a layer renamed away from
                    // a matching name still triggers a refresh through its old state.
                    if (
                        PassFilter (e.NewState, data.Value, nameParam) ||
                        e.OldState != null && PassFilter (e.OldState, data.Value, nameParam)) {

                        // One refresh per event is enough, so the loop exits at the first hit.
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
