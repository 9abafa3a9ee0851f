/*
 * Lists the main viewports of the current document's views that are standard modeling viewports
 * and pass the name filter. It expires the document when such views are created, destroyed or
 * renamed. SolveInstance maps each RhinoView to its MainViewport, drops other viewport types,
 * filters through PassFilter, and converts the rest to ModelStandardViewport inside the
 * synchronized scope. AddModelHandlers and RemoveModelHandlers attach and detach three RhinoView
 * events on top of the base handlers. ViewTableEvent calls DocumentModified only when the changed
 * view could appear in the output.
 */
using System;
using System.Dynamic;
using System.Linq;

using GH_IO.Serialization;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Params;

using Rhino;
using Rhino.Display;

namespace IOComponents.Rhinoceros.Query
{
    public sealed class QueryStandardViewports : QueryContent
    {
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
            new ParamDefinition(new Param_ModelStandardViewport
            {
                Name = "Viewports",
                NickName = "V",
                Description = "The resultant list of available model viewports",
                ExpireOnChange = null,
                Access = GH_ParamAccess.list
            })
        };

        public override Guid ComponentGuid => new Guid("{0fee6d09-eed8-4b01-ae29-de1806683baf}");
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("QueryViewports");

        public QueryStandardViewports() : base("Query Viewports", "Viewports", "Query a Rhino document for all available viewports", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (!(CurrentDocument is RhinoDoc document))
                return;

            int i = 0;

            if (!TryGetData(DA, Inputs[i++].Param.Name, out string name))
                return;

            var param = Params.Input[0] as Param_MatchText;

            using (ModelManifest.SynchronizedScope(ExpireOnModelEvent))
            {
                // The viewport type check comes before PassFilter, so only standard modeling
                // viewports reach the name match.
                var content = document.Views
                    .Select(x => x.MainViewport)
                    .Where(x => x.ViewportType == ViewportType.StandardModelingViewport)
                    .Where(x => PassFilter(x, name, param))
                    .Select(x => (ModelStandardViewport)x);

                DA.SetDataList(0, content.TakeWhileIsNotEscapeKeyDown(this));
            }
        }

        /// <summary>
        /// Base handlers are added first and removed last, so RemoveModelHandlers undoes the
        /// subscriptions in reverse order. One handler serves both Create and Destroy.
        /// </summary>
        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();

            RhinoView.Create += ViewTableEvent;
            RhinoView.Destroy += ViewTableEvent;
            RhinoView.Rename += ViewRenameEvent;
        }

        protected override void RemoveModelHandlers()
        {
            RhinoView.Rename -= ViewRenameEvent;
            RhinoView.Destroy -= ViewTableEvent;
            RhinoView.Create -= ViewTableEvent;

            base.RemoveModelHandlers();
        }
        /// <summary>
        /// Applies the same tests as SolveInstance, in order: viewport type, then document, then
        /// name.
        /// </summary>
        private void ViewTableEvent(object sender, ViewEventArgs e)
        {
            if (e.View.MainViewport.ViewportType != ViewportType.StandardModelingViewport)
                return;

            if (!IsRelevantDocument(e.View.Document))
                return;

            var param = Params.Input[0] as Param_MatchText;
            var data = param.VolatileData;

            // When name patterns are present, the first pattern the view passes triggers
            // DocumentModified and returns, so one event expires the document at most once.
            // AllData(true) skips null items. With no patterns, every standard view of a relevant
            // document counts.
            if (!data.IsEmpty)
            {
                foreach (GH_String item in data.AllData(true))
                {
                    if (PassFilter(e.View, item.Value, param))
                    {
                        DocumentModified(e.View.Document);

                        return;
                    }
                }
            }
            else DocumentModified(e.View.Document);
        }

        /// <summary>
        /// Unlike ViewTableEvent, this handler checks only viewport type and document, not the name
        /// patterns.
        /// </summary>
        private void ViewRenameEvent(object sender, ViewEventArgs e)
        {
            // The previous name is not known here, so any rename of a standard view expires it.
            if (e.View.MainViewport.ViewportType == ViewportType.StandardModelingViewport && IsRelevantDocument(e.View.Document))
                DocumentModified(e.View.Document);
        }
    }
}
