/*
 * Lists the layout viewports of the current Rhino document as a list output, optionally filtered
 * by name. SolveInstance walks the document's views and keeps main viewports of page type that
 * pass the name filter. It converts each one to a ModelPageViewport. Handlers on view creation,
 * destruction and renaming mark the component modified when a layout in a relevant document
 * changes. Creation and destruction also test the view against the current filter values.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino;
using Rhino.Display;
using System;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Query
{
    public sealed class QueryPageViewports : QueryContent
    {
        /// <summary>
        /// The matching method for this optional text is stored on the Param_MatchText instance at
        /// input index 0, and that instance is handed to PassFilter together with the text.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_MatchText()
            {
                Name = "Name",
                NickName = "N",
                Description = "Name filter. Right-click on this parameter to set the matching method.",
                Optional = true
            })
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelPageViewport()
            {
                Name = "Layouts",
                NickName = "Ly",
                Description = "The resultant list of available layout viewports",
                Access = GH_ParamAccess.list,
                ExpireOnChange = null
            })
        };

        public override Guid ComponentGuid => new Guid("{DD56E383-3492-4DA2-B857-781FAF3F6A39}");

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

        protected override Bitmap Icon => BitmapExtension.LoadSVG("QueryPages");

        public QueryPageViewports() : base("Query Layouts", "Layouts", "Query a Rhino document for all available layout viewports", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        public override void AddedToDocument(GH_Document document)
        {
            // An output still named "Pages" is renamed to "Layouts" before the base call, so that
            // it matches the Outputs definition.
            IGH_Param p = Params.Output.FirstOrDefault(x => x.Name == "Pages");

            if (p is object)
            {
                p.Name = "Layouts";
            }

            base.AddedToDocument(document);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            RhinoDoc doc = CurrentDocument;

            if (doc is null)
            {
                return;
            }

            int i = 0;

            // The filter is fetched by the parameter's name rather than by index, and when
            // TryGetData fails the solve stops with no output.
            if (!TryGetData(DA, inputs[i++].Param.Name, out string name))
            {
                return;
            }

            Param_MatchText param = Params.Input[0] is Param_MatchText p ? p : null;

            using (ModelManifest.SynchronizedScope(ExpireOnModelEvent))
            {
                // Only each view's main viewport is inspected, and it has to be a page view main
                // viewport to be listed.
                var rhViewports = doc.
                    Views.
                    Select(x => x.MainViewport).
                    Where(x => x.ViewportType == ViewportType.PageViewMainViewport).
                    Where(x => PassFilter(x, name, param)).
                    TakeWhileIsNotEscapeKeyDown(this);

                var ghViewports = rhViewports.
                    Select(x => (ModelPageViewport)x);

                DA.SetDataList(0, ghViewports.TakeWhileIsNotEscapeKeyDown(this));
            }
        }

        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();

            // Create and Destroy share one handler because both change the set of layouts, while
            // renames go to a separate handler.
            RhinoView.Create += ViewTableEvent;
            RhinoView.Destroy += ViewTableEvent;
            RhinoView.Rename += ViewRenameEvent;
        }

        protected override void RemoveModelHandlers()
        {
            // Unsubscribes in the reverse order of AddModelHandlers, then lets the base detach its
            // own handlers.
            RhinoView.Rename -= ViewRenameEvent;
            RhinoView.Destroy -= ViewTableEvent;
            RhinoView.Create -= ViewTableEvent;

            base.RemoveModelHandlers();
        }

        private void ViewTableEvent(object sender, ViewEventArgs e)
        {
            // Views that are not layouts never affect the output, so they are filtered out before
            // the document check.
            if (e.View.MainViewport.ViewportType != ViewportType.PageViewMainViewport)
            {
                return;
            }

            if (!IsRelevantDocument(e.View.Document))
            {
                return;
            }

            Param_MatchText param = Params.Input[0] is Param_MatchText p ? p : null;

            var data = param.VolatileData;

            // When filter values exist, the first value that the created or destroyed layout
            // passes expires the component and ends the loop, so DocumentModified runs at most
            // once per event. If no value matches, the component is left alone.
            if (!data.IsEmpty)
            {
                foreach (GH_String name in data.AllData(true))
                {
                    if (PassFilter(e.View, name.Value, param))
                    {
                        DocumentModified(e.View.Document);

                        return;
                    }
                }
            }
            else
            {
                // With no filter values every layout is listed, so any layout creation or
                // destruction expires the component.
                DocumentModified(e.View.Document);
            }
        }

        private void ViewRenameEvent(object sender, ViewEventArgs e)
        {
            // The previous name is not known here, so any rename of a page layout expires it.
            if (e.View.MainViewport.ViewportType == ViewportType.PageViewMainViewport && IsRelevantDocument(e.View.Document))
                DocumentModified(e.View.Document);
        }
    }
}
