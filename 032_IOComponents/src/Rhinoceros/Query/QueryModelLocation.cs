/*
 * Outputs the earth anchor point of the current Rhino document as a single item, and takes no
 * inputs. SolveInstance wraps the document's anchor point in a ModelEarthAnchorPoint. The context
 * menu runs two Rhino commands that edit that location. While model handlers are attached, a
 * document property change is compared with the last output, and the component is marked modified
 * only when the location differs or no earlier value exists.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino;
using System;
using IOComponents.Properties;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace IOComponents.Rhinoceros.Query
{
    public sealed class QueryModelLocation : QueryContent
    {
        /// <summary>
        /// The component has no inputs, so Inputs exposes an empty array.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[0];

        /// <summary>
        /// SolveInstance writes this single item output at index 0, and DocumentPropertiesChanged
        /// reads it back from the same index.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_EarthAnchorPoint()
            {
                Name = "Location",
                NickName = "L",
                Description = "The model location on earth",
                Access = GH_ParamAccess.item,
                ExpireOnChange = null
            })
        };

        public override Guid ComponentGuid => new Guid("{902E68A0-33FE-4301-B5E7-35AA0F835DA9}");

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        protected override Bitmap Icon => Resources.QueryEarthAnchor_24x24;

        public QueryModelLocation() : base("Query Model Location", "Model Location", "Query a Rhino document for its location on earth", ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            RhinoDoc doc = CurrentDocument;

            // With no current document nothing is written, so the output stays empty and the
            // change handler later counts any property change as a modification.
            if (doc is null)
            {
                return;
            }

            using (ModelManifest.SynchronizedScope(ExpireOnModelEvent))
            {
                DA.SetData(0, new ModelEarthAnchorPoint(doc.EarthAnchorPoint));
            }
        }

        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            Menu_AppendSeparator(menu);
            // Both entries are enabled only while Rhino has an active document, and their handlers
            // check ActiveDocument again and do nothing when it is null.
            Menu_AppendItem(menu, "Set Earth Anchor Point…", Menu_EarthAnchorPoint, RhinoDoc.ActiveDoc is object);
            Menu_AppendItem(menu, "Manage Document Location…", Menu_ModelLocation, RhinoDoc.ActiveDoc is object);

            base.AppendAdditionalMenuItems(menu);
        }

        private void Menu_EarthAnchorPoint(object sender, EventArgs e)
        {
            RhinoDoc doc = ActiveDocument;

            if (doc is null)
            {
                return;
            }

            // Runs the command script against the document identified by its runtime serial
            // number, with echo turned off.
            RhinoApp.RunScript(doc.RuntimeSerialNumber, "!_-EarthAnchorPoint _Enter", false);
        }

        private void Menu_ModelLocation(object sender, EventArgs e)
        {
            RhinoDoc doc = ActiveDocument;

            if (doc is null)
            {
                return;
            }

            RhinoApp.RunScript(doc.RuntimeSerialNumber, "!_-DocumentPropertiesPage _Location", false);
        }

        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();

            // This is a static Rhino event, so RemoveModelHandlers must unsubscribe the same
            // handler or the component keeps receiving notifications.
            RhinoDoc.DocumentPropertiesChanged += DocumentPropertiesChanged;
        }

        protected override void RemoveModelHandlers()
        {
            base.RemoveModelHandlers();

            RhinoDoc.DocumentPropertiesChanged -= DocumentPropertiesChanged;
        }

        private void DocumentPropertiesChanged(object sender, DocumentEventArgs e)
        {
            if (!RhinoApp.IsOnMainThread)
            {
                return;
            }

            if (!IsRelevantDocument(e.Document))
            {
                return;
            }

            // If the output is empty or does not hold a ModelEarthAnchorPoint, the equality check
            // is skipped and the change always counts as a modification.
            ModelEarthAnchorPoint oldPoint = Params.Output[0].VolatileData.AllData(true).FirstOrDefault() as ModelEarthAnchorPoint;
            if (oldPoint is object)
            {
                ModelEarthAnchorPoint newPoint = new ModelEarthAnchorPoint(e.Document.EarthAnchorPoint);
                // An equal anchor point means some other document property changed, so the
                // component is not expired.
                if (oldPoint.Equals(newPoint))
                {
                    return;
                }
            }

            DocumentModified(e.Document);
        }
    }
}
