/*
 * Lists the named views of the current Rhino document whose names match an optional text filter.
 * SolveInstance reads the pattern by the input's parameter name and uses the Param_MatchText at
 * input 0 for matching. Each ViewInfo that passes PassFilter is converted to ModelNamedView. The
 * deferred query runs inside the scope opened with ExpireOnModelEvent.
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
    public sealed class QueryNamedViews : QueryContent
    {
        /// <summary>
        /// The name filter must stay first, because SolveInstance casts Params.Input[0] to
        /// Param_MatchText.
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
                Name = "Views",
                NickName = "V",
                Description = "The resultant list of available model named views",
                ExpireOnChange = null,
                Access = GH_ParamAccess.list
            })
        };

        public override Guid ComponentGuid => new Guid("{8159A06A-1E33-498E-8884-97D3F76D1D7C}");
        public override GH_Exposure Exposure => GH_Exposure.primary;
        protected override System.Drawing.Bitmap Icon => Properties.Resources.QueryNamedViews_24x24;

        public QueryNamedViews() : base("Query Named Views", "Named Views", "Query a Rhino document for all available named views", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // No current RhinoDoc means no output is set.
            if (!(CurrentDocument is RhinoDoc document))
                return;

            int i = 0;

            // A failed read of the pattern stops the solve.
            if (!TryGetData(DA, Inputs[i++].Param.Name, out string name))
                return;

            var param = Params.Input[0] as Param_MatchText;

            using (ModelManifest.SynchronizedScope(ExpireOnModelEvent))
            {
                var content = document.NamedViews
                    .Where(x => PassFilter(x, name, param))
                    .Select(x => (ModelNamedView)x);

                // Enumeration happens here, so the Where and Select run while the using scope is
                // still open.
                DA.SetDataList(0, content.TakeWhileIsNotEscapeKeyDown(this));
            }
        }

        /// <summary>
        /// Null views never pass. The name is matched against the pattern using the parameter's
        /// matching method.
        /// </summary>
        private static bool PassFilter(ViewInfo content, string pattern, Param_MatchText param)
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
