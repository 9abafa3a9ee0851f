/*
 * Lists the non-deleted annotation styles of the active Rhino document whose names pass the Name
 * input filter, and recomputes when the style table changes. SolveInstance reads the filter string
 * and the Name parameter itself, then filters the document's DimStyles table and outputs one model
 * reference per match. AddModelHandlers and RemoveModelHandlers attach and detach
 * DimensionStyleTableEvent. That handler asks for a refresh only when a changed style's old or new
 * state passes one of the filters currently on the Name input.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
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
    public class QueryModelDimensionStyles : QueryModelComponent {
        /// <summary>
        /// The Name input gets a default of "*", so an unconnected input still supplies a filter
        /// string.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition (new Param_MatchText () {
                Name = "Name",
                NickName = "N",
                Description = "An optional name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            }.SetDefaultValue ("*"), ZuiComponent.ParamRelevance.Binding),
        };

        /// <summary>
        /// List access means one solve writes every matching style into a single output list.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
            new ParamDefinition (new Param_ModelDimensionStyle () {
                Name = "Annotation Styles",
                NickName = "As",
                Description = "The resultant list of available annotation styles in the model.",
                Access = GH_ParamAccess.list
            }, ZuiComponent.ParamRelevance.Binding),
        };

        /// <inheritdoc />
        public override Guid ComponentGuid => new Guid ("{0233A5E5-91D3-4CD6-BE0F-6D7CE5DE3202}");

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.secondary;

        /// <inheritdoc />
        protected override Bitmap Icon => BitmapExtension.LoadSVG ("QueryDimesionStyles");

        /// <inheritdoc />
        public QueryModelDimensionStyles () : base ("Query Annotation Styles", "Styles", "Query a Rhino document for all available annotation styles", ModuleOptions.ComponentsCategory, "Annotations") { }

        /// <inheritdoc />
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc />
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc />
        protected override void SolveInstance (IGH_DataAccess DA) {
            // With no active document the solve ends and nothing is written to the output.
            var document = Instances.ActiveRhinoDoc;
            if (document == null) return;

            // i walks the inputs in declaration order, so each TryGetData reads its parameter by
            // name.
            var i = 0;
            // Parameter: Name
            if (!TryGetData (DA, inputs[i++].Param.Name, out string nameFilter)) return;

            // Input 0 is the Name parameter; PassFilter receives it so matching follows the method
            // chosen on it.
            var nameFilterParam = Params.Input[0] as Param_MatchText;

            // The LINQ chain is deferred and runs as SetDataList consumes it; each surviving style
            // becomes a reference built from the document and the style's Id.
            DA.SetDataList (0, document.DimStyles
                .Where (x => !x.IsDeleted && PassFilter (x, nameFilter, nameFilterParam))
                .TakeWhileIsNotEscapeKeyDown (this, 2)
                .Select (x => new GH_ModelDimensionStyle (document, x.Id)));
        }

        /// <inheritdoc />
        protected override void AddModelHandlers () {
            base.AddModelHandlers ();
            // Base handlers attach first, and removal below detaches in reverse order.
            RhinoDoc.DimensionStyleTableEvent += DimensionStyleTableEvent;
        }

        /// <inheritdoc />
        protected override void RemoveModelHandlers () {
            RhinoDoc.DimensionStyleTableEvent -= DimensionStyleTableEvent;
            base.RemoveModelHandlers ();
        }

        private void DimensionStyleTableEvent (object sender, DimStyleTableEventArgs e) {
            // Only event types whose enum value is at or below Modified get past this check.
            if (e.EventType > DimStyleTableEventType.Modified) return;
            if (!IsRelevantDocument (e.Document)) return;

            var nameParam = Params.Input[0] as Param_MatchText;
            var structure = nameParam.VolatileData;

            // With no filter data, every relevant change triggers a refresh.
            if (!structure.IsEmpty) {
                foreach (GH_String data in structure.AllData (true)) {

                    // Both states are tested, so a rename from "Dim A" to "Note" under filter
                    // "Dim*" fails on the new state but passes on the old one, and the style is
                    // dropped from the output.
                    if (PassFilter (e.NewState, data.Value, nameParam) ||
                        PassFilter (e.OldState, data.Value, nameParam)) {

                        // The first match triggers one refresh and ends the loop.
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
