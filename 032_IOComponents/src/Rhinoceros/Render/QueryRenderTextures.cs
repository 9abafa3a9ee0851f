/*
 * Collects the render textures found under the current Rhino document's materials, environments
 * and textures, filters them by name, and outputs them as model textures. GetContent is called
 * with the Nested input for each top-level item of all three collections, and OfType discards
 * anything that is not a RenderTexture. The lazily built sequence is enumerated by SetDataList
 * inside the synchronized manifest scope, which also registers expiry on model events.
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
    public class QueryRenderTextures : QueryRenderContent<RenderTexture>
    {
        #region Inputs
        /// <summary>
        /// Index 0 is the name filter and index 1 is the Nested flag. SolveInstance reads them by
        /// incrementing i, so the order here is binding.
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
            new ParamDefinition(new Param_ModelRenderTexture
            {
                Name = @"Textures",
                NickName = "T",
                Description = @"The resultant list of available textures in the model.",
                Access = GH_ParamAccess.list
            })
        };
        #endregion

        public override Guid ComponentGuid => new Guid("{91B5CFC2-A618-48E3-BDC5-1FBC356D4B68}");
        public override GH_Exposure Exposure => GH_Exposure.tertiary;
        protected override System.Drawing.Bitmap Icon => Resources.QueryTextures_24x24;

        public QueryRenderTextures()
            : base(@"Query Model Textures",
                  @"Textures",
                  @"Query a Rhino document for all available render textures",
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
            if (!TryGetData(DA, inputs[i++].Param.Name, out bool? nested))
                return;
            // Null when the first input is not a Param_MatchText, because of the as cast.
            // PassFilter receives it together with the name.
            var param = Params.Input[0] as Param;

            using (ModelManifest.SynchronizedScope(model =>
            {
                ExpireOnModelEvent(model);
            }))
            {
                // The three sources are concatenated in a fixed order: textures reached through
                // materials come first, then those under environments, then those under the
                // document's texture list. The name filter applies to the combined sequence.
                var renderTextures = from renderTexture in document.RenderMaterials.SelectMany(x => GetContent(x, nested)).OfType<RenderTexture>()
                                         .Concat(document.RenderEnvironments.SelectMany(x => GetContent(x, nested)).OfType<RenderTexture>())
                                         .Concat(document.RenderTextures.SelectMany(x => GetContent(x, nested)).OfType<RenderTexture>())
                                     where PassFilter(renderTexture, name, param)
                                     select (ModelRenderTexture)renderTexture;

                // Enumerating here runs the whole concatenated query, which is why this call stays
                // inside the using block.
                DA.SetDataList(0, renderTextures.TakeWhileIsNotEscapeKeyDown(this));
            }
        }
    }
}
