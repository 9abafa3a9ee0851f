/*
 * Lists the named construction planes of the current Rhino document whose names match an optional
 * text filter. SolveInstance reads the pattern through TryGetData using the input's parameter name
 * and takes the Param_MatchText at input 0 for its matching method. Each plane passes through
 * PassFilter before being converted to ModelNamedConstructionPlane. The lazy Where and Select
 * chain is enumerated by SetDataList inside the scope opened with ExpireOnModelEvent.
 */
using System;
using System.Dynamic;
using System.Linq;

using GH_IO.Serialization;

using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Params;

using Rhino;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Query
{
    public sealed class QueryNamedConstructionPlanes : QueryContent
    {
        /// <summary>
        /// SolveInstance reads this input both by its position in Inputs and as Params.Input[0], so
        /// it must stay the first input.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_MatchText
            {
                Name = "Name",
                NickName = "N",
                Description = "Name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            })
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelContent
            {
                Name = "CPlanes",
                NickName = "Cp",
                Description = "The resultant list of available model named construction planes",
                ExpireOnChange = null,
                Access = GH_ParamAccess.list
            })
        };

        public override Guid ComponentGuid => new Guid("{A1E93F82-2562-4719-9302-D2E3225FB0F9}");
        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;
        protected override System.Drawing.Bitmap Icon => Properties.Resources.QueryConstructionPlanes_24x24;

        public QueryNamedConstructionPlanes() : base("Query Named CPlanes", "CPlanes", "Query a Rhino document for all available named construction planes", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Without a current RhinoDoc the solve returns before setting any output.
            if (!(CurrentDocument is RhinoDoc document))
                return;

            int i = 0;

            // A failed read ends the solve with no output.
            if (!TryGetData(DA, Inputs[i++].Param.Name, out string name))
                return;

            var param = Params.Input[0] as Param_MatchText;

            using (ModelManifest.SynchronizedScope(ExpireOnModelEvent))
            {
                var content = document.NamedConstructionPlanes
                    .Where(x => PassFilter(x, name, param))
                    .Select(x => (ModelNamedConstructionPlane)x);

                // SetDataList must stay inside the using block, because the query is deferred and
                // only runs when it is enumerated here.
                DA.SetDataList(0, content.TakeWhileIsNotEscapeKeyDown(this));
            }
        }

        /// <summary>
        /// Null table entries are dropped. Otherwise the result is the MatchText verdict for the
        /// plane's name against the pattern.
        /// </summary>
        private static bool PassFilter(ConstructionPlane content, string pattern, Param_MatchText param)
        {
            if (content is null)
                return false;

            if (!param.MatchText(content.Name, pattern))
                return false;

            return true;
        }

        internal override bool IsSyncroniseCapable => false;
    }
}
