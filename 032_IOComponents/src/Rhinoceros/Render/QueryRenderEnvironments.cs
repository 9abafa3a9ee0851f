/*
 * Lists the current Rhino document's render environments whose names pass an optional text filter,
 * and outputs them as model environment values. SolveInstance reads the filter, then opens a
 * synchronized manifest scope that registers the component to expire on model events, and fills
 * the single list output while that scope is still open.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using IOComponents.Rhinoceros.Query;
using Rhino;
using Rhino.Render;
using static IOComponents.ZuiComponent;
using Param = Grasshopper.Rhinoceros.Params.Param_MatchText;

namespace IOComponents.Rhinoceros.Render
{
    public class QueryRenderEnvironments : QueryRenderContent<RenderEnvironment>
    {
        #region Inputs
        /// <summary>
        /// Shared by every instance, and Inputs returns this same array. The order of entries must
        /// match the i++ reads in SolveInstance.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param
            {
                Name = @"Name",
                NickName = "N",
                Description = @"Name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            })
        };
        #endregion
        #region Outputs
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelRenderEnvironment
            {
                Name = @"Environments",
                NickName = "E",
                Description = @"The resultant list of available environments in the model.",
                Access = GH_ParamAccess.list
            })
        };
        #endregion

        /// <summary>
        /// Identifies this component type in saved Grasshopper definitions, so it has to stay
        /// fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{00C2FE26-2082-44E4-A4FF-9460E8CECBD2}");
        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;
        protected override System.Drawing.Bitmap Icon => Resources.QueryEnvironments_24x24;

        public QueryRenderEnvironments()
            : base(@"Query Model Environments",
                  @"Environments",
                  @"Query a Rhino document for all available render environments",
                  ModuleOptions.ComponentsCategory,
                  ModuleOptions.SceneSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Without a Rhino document there is nothing to query, so the method returns before any
            // output is set.
            if (!(CurrentDocument is RhinoDoc document))
                return;

            var i = 0;
            // Reads the input named by inputs[0] and then advances i. A failed read ends the solve
            // with no output.
            if (!TryGetData(DA, inputs[i++].Param.Name, out string name))
                return;
            // Because this is an as cast, param is null if the first input is not a
            // Param_MatchText. It is passed to PassFilter together with the name.
            var param = Params.Input[0] as Param;

            using (ModelManifest.SynchronizedScope(model =>
            {
                ExpireOnModelEvent(model);
            }))
            {
                // This is a deferred LINQ query, so it runs only when SetDataList enumerates it
                // below, which is still inside the synchronized scope.
                var renderEnvironments = from renderEnvironment in document.RenderEnvironments
                                         where PassFilter(renderEnvironment, name, param)
                                         select (ModelRenderEnvironment)renderEnvironment;

                DA.SetDataList(0, renderEnvironments.TakeWhileIsNotEscapeKeyDown(this));
            }
        }
    }
}
