/*
 * Lists the current Rhino document's render materials whose names pass an optional filter, and
 * places the default material first when it also passes. Inputs are read in declaration order. The
 * query is then built inside a synchronized manifest scope that expires the component on model
 * events, and the result fills the single list output. An extra Nested input is passed to
 * GetContent for each top-level material.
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
    public class QueryRenderMaterials : QueryRenderContent<RenderMaterial>
    {
        #region Inputs
        /// <summary>
        /// Read by index in SolveInstance, where index 0 is the name filter and index 1 is the
        /// Nested flag. Reordering this array changes which value each read receives.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param
            {
                Name = @"Name",
                NickName = "N",
                Description = @"Name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            }),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean
            {
                Name = @"Nested",
                NickName = "Nt",
                Description = @"Whether the query should contain materials depending if they are nested or not.",
                Optional = true
            })
        };
        #endregion
        #region Outputs
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelRenderMaterial
            {
                Name = @"Materials",
                NickName = "M",
                Description = @"The resultant list of available materials in the model.",
                Access = GH_ParamAccess.list
            })
        };
        #endregion

        public override Guid ComponentGuid => new Guid("{B4804676-05F8-4EDD-80AC-7C7227066A6B}");
        public override GH_Exposure Exposure => GH_Exposure.primary;
        protected override System.Drawing.Bitmap Icon => Resources.QueryMaterials_24x24;

        public QueryRenderMaterials()
            : base(@"Query Model Materials",
                  @"Materials",
                  @"Query a Rhino document for all available render materials",
                  ModuleOptions.ComponentsCategory,
                  ModuleOptions.MaterialsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (!(CurrentDocument is RhinoDoc document))
                return;

            var i = 0;
            if (!TryGetData(DA, inputs[i++].Param.Name, out string name))
                return;
            // Reads the second input, because i was already incremented by the previous call. A
            // failed read ends the solve with no output set.
            if (!TryGetData(DA, inputs[i++].Param.Name, out bool? nested))
                return;
            var param = Params.Input[0] as Param;

            using (ModelManifest.SynchronizedScope(model =>
            {
                ExpireOnModelEvent(model);
            }))
            {
                // Each top-level document material is expanded through GetContent with the Nested
                // value. OfType then keeps only RenderMaterial items before the name filter runs.
                var renderMaterials = from renderMaterial in document.RenderMaterials.SelectMany(x => GetContent(x, nested)).OfType<RenderMaterial>()
                                      where PassFilter(renderMaterial, name, param)
                                      select (ModelRenderMaterial)renderMaterial;

                // ModelRenderMaterial.Default is not part of the document query above, so it is
                // tested separately with QueryContent.PassFilter. If it passes, Prepend makes it
                // the first output item.
                if (QueryContent.PassFilter(ModelRenderMaterial.Default, name, param))
                    renderMaterials = renderMaterials.Prepend(ModelRenderMaterial.Default);

                // Enumeration of the deferred query, including any prepended default, happens here
                // inside the using block.
                DA.SetDataList(0, renderMaterials.TakeWhileIsNotEscapeKeyDown(this));
            }
        }
    }
}
