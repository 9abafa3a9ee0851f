/*
 * Lists the non-deleted hatch patterns of the active Rhino document whose names pass the Name
 * input filter. SolveInstance reads the filter string and the Name parameter, filters the
 * document's HatchPatterns table and outputs one model reference per match. This class attaches no
 * table event handler of its own, so any refresh on document changes comes from the base class
 * alone.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.DocObjects;
using System;
using System.Drawing;
using System.Linq;
using IOComponents.Rhinoceros.Query;

namespace IOComponents.Rhinoceros.Query {

    /// <inheritdoc />
    public class QueryModelHatches : QueryModelComponent {
        /// <summary>
        /// The Name input gets a default of "*", so an unconnected input still supplies a filter
        /// string.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition (new Param_MatchText () {
                Name = "Name",
                NickName = "N",
                Description = "An optional hatch pattern name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            }.SetDefaultValue ("*"), ZuiComponent.ParamRelevance.Binding),
        };

        /// <summary>
        /// The output has list access, so all matching patterns go into one list.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
            new ParamDefinition (new Param_ModelHatchPattern () {
                Name = "Hatch Patterns",
                NickName = "P",
                Description = "The resultant list of available hatch patterns in the model.",
                Access = GH_ParamAccess.list
            }, ZuiComponent.ParamRelevance.Binding),
        };

        /// <inheritdoc />
        public override Guid ComponentGuid => new Guid ("{FF5D442A-44F2-4631-9295-DBB43EFECB7A}");

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <inheritdoc />
        protected override Bitmap Icon => BitmapExtension.LoadSVG ("QueryHatches");

        /// <inheritdoc />
        public QueryModelHatches () : base ("Query Model Hatch Patterns", "Hatches", "Query a Rhino document for all available hatch patterns", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

        /// <inheritdoc />
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc />
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc />
        protected override void SolveInstance (IGH_DataAccess DA) {
            // Without an active document the component writes nothing.
            var document = Instances.ActiveRhinoDoc;
            if (document == null) return;

            var i = 0;
            // Parameter: Name
            if (!TryGetData (DA, inputs[i++].Param.Name, out string nameFilter)) return;

            // Input 0 is the Name parameter; PassFilter uses the matching method chosen on it.
            var nameFilterParam = Params.Input[0] as Param_MatchText;

            // Deleted patterns are skipped, the chain runs lazily while SetDataList reads it, and
            // each match is wrapped with the document and its Id.
            DA.SetDataList (0, document.HatchPatterns
                .Where (x => !x.IsDeleted && PassFilter (x, nameFilter, nameFilterParam))
                .TakeWhileIsNotEscapeKeyDown (this, 2)
                .Select (x => new GH_ModelHatchPattern (document, x.Id)));
        }
    }
}
