/*
 * Defines five Grasshopper components that list the layers, linetypes, hatch patterns, annotation
 * styles and render materials of the active Rhino document, filtered by a name string that
 * defaults to "*". In each SolveInstance, the name input is read, the matching document table is
 * filtered through PassFilter, and the output holds references built only from item ids. The
 * layer, linetype, annotation style and material components also hook Rhino table or
 * render-content events while their model handlers are registered. They call DocumentModified when
 * a changed item's new or old state passes any current filter string, so unrelated edits do not
 * trigger a refresh. The hatch component overrides neither handler method and so keeps the base
 * behaviour.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;
using Rhino.Render;
using static IOComponents.ZuiComponent;

namespace IOComponents.ModelAttributes.Components
{
    /// <summary>
    /// Outputs the layers of the active document whose names pass the filter and which are not
    /// marked deleted, and refreshes when a layer change touches the filter.
    /// </summary>
    public class QueryModelLayers : QueryModelComponent
    {
        #region Fields

        /// <summary>
        /// Static, so every instance of this component shares one definition array; SolveInstance
        /// looks the input up by its Param.Name, so renaming the parameter changes which value
        /// TryGetData reads.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new[]
        {
            new ParamDefinition(
                new Param_String { Name = "Name", NickName = "N", Description = "An optional name filter. A wildcard (*) input will return all available geometry.", Optional = true }.SetDefaultValue("*"),
                ParamRelevance.Binding
                ),
        };

        private static readonly ParamDefinition[] outputs = new[]
        {
            new ParamDefinition(
                new Param_ModelLayer { Name =  "Layers", NickName = "L", Description = "The resultant list of available layers in the model.", Access = GH_ParamAccess.list },
                ParamRelevance.Binding
                ),
        };

        #endregion

        #region Properties

        /// <summary>
        /// Identifies the component in saved definitions; changing it would stop existing files
        /// from resolving this component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("1778F81A-DBAB-422C-9D84-98A5F6D260FB");

        /// <summary>
        /// Places the component in the primary group of its subcategory ribbon panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.primary;

        protected override Bitmap Icon => UIUtility.LoadSVG("QueryLayers");

        #endregion

        #region Constructors

        public QueryModelLayers()
            : base("Query Model Layers", "Layers",
                  "Query a Rhino document for all available layers",
                  ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
        {
        }

        #endregion

        #region ZuiComponent

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// With no active Rhino document, or when the name cannot be read, the method returns
        /// before SetDataList, leaving output 0 unset for this solution.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Read inputs
            if (!(Instances.ActiveRhinoDoc is RhinoDoc doc))
                return;

            // The post-increment keeps the index pointing at the next input, so further inputs can
            // be read in declaration order.
            var index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name))
                return;


            // Compute result
            DA.SetDataList(0, doc.Layers.Where(x => !x.IsDeleted && PassFilter(x, name)).TakeWhileIsNotEscapeKeyDown(this).Select(x => new GH_ModelLayer(x.Id)));
        }

        /// <summary>
        /// Base handlers are registered first and removed last, so the order of registration is
        /// mirrored on teardown.
        /// </summary>
        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();
            // RhinoDoc.LayerTableEvent is static and keeps a reference to this component until
            // RemoveModelHandlers unsubscribes it.
            RhinoDoc.LayerTableEvent += LayerTableEvent;
        }
        protected override void RemoveModelHandlers()
        {
            RhinoDoc.LayerTableEvent -= LayerTableEvent;
            base.RemoveModelHandlers();
        }

        /// <summary>
        /// Decides whether a layer table change can alter this component's output, testing it
        /// against every filter string currently held by the name input.
        /// </summary>
        private void LayerTableEvent(object sender, LayerTableEventArgs e)
        {
            // Only event types ordered at or below Modified in LayerTableEventType are handled;
            // any later value returns without invalidating.
            if (e.EventType > LayerTableEventType.Modified)
                return;

            // AllData(true) walks every branch of the input's current data; OfType keeps just the
            // strings, so each distinct filter value is tested.
            foreach (var filter in Params.Input[0].VolatileData.AllData(true).OfType<GH_String>())
                if (PassFilter(e.NewState, filter.Value) || e.OldState is object && PassFilter(e.OldState, filter.Value))
                {
                    DocumentModified(e.Document);
                    // One matching filter is enough, so DocumentModified is called at most once
                    // per event even when several filter strings match.
                    break;
                }
        }

        #endregion
    }


    /// <summary>
    /// Outputs the linetypes of the active document that pass the name filter and are not deleted,
    /// and refreshes on relevant linetype table changes.
    /// </summary>
    public class QueryModelLinetypes : QueryModelComponent
    {
        #region Fields

        /// <summary>
        /// Shared by all instances of this class; SolveInstance reads the value through this
        /// definition's Param.Name.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new[]
        {
            new ParamDefinition(
                new Param_String { Name = "Name", NickName = "N", Description = "An optional name filter. A wildcard (*) input will return all available geometry.", Optional = true }.SetDefaultValue("*"),
                ParamRelevance.Binding
                ),
        };

        private static readonly ParamDefinition[] outputs = new[]
        {
            new ParamDefinition(
                new Param_ModelLinetype { Name =  "Linetypes", NickName = "L", Description = "The resultant list of available linetypes in the model.", Access = GH_ParamAccess.list },
                ParamRelevance.Binding
                ),
        };

        #endregion

        #region Properties

        /// <summary>
        /// Keeps saved definitions bound to this component; changing it breaks their lookup.
        /// </summary>
        public override Guid ComponentGuid => new Guid("7E266319-A439-481E-AFA5-DAA09AB97417");

        public override GH_Exposure Exposure => GH_Exposure.primary;

        protected override Bitmap Icon => UIUtility.LoadSVG("QueryLinetype");

        #endregion

        #region Constructors

        public QueryModelLinetypes()
            : base("Query Model Linetypes", "Linetypes",
                  "Query a Rhino document for all available linetypes",
                  ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
        {
        }

        #endregion

        #region ZuiComponent

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Returns early without setting output 0 when there is no active document or the name
        /// cannot be read.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Read inputs
            if (!(Instances.ActiveRhinoDoc is RhinoDoc doc))
                return;

            var index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name))
                return;


            // Compute result
            DA.SetDataList(0, doc.Linetypes.Where(x=>!x.IsDeleted && PassFilter(x, name)).TakeWhileIsNotEscapeKeyDown(this).Select(x => new GH_ModelLinetype(x.Id)));
        }

        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();
            // Subscribed after the base handlers and removed before them in RemoveModelHandlers.
            RhinoDoc.LinetypeTableEvent += LinetypeTableEvent;
        }
        protected override void RemoveModelHandlers()
        {
            RhinoDoc.LinetypeTableEvent -= LinetypeTableEvent;
            base.RemoveModelHandlers();
        }

        /// <summary>
        /// Same test as the layer handler: a linetype change refreshes the component when its new
        /// or old state matches any current filter string.
        /// </summary>
        private void LinetypeTableEvent(object sender, LinetypeTableEventArgs e)
        {
            // Event types ordered after Modified in LinetypeTableEventType are ignored.
            if (e.EventType > LinetypeTableEventType.Modified)
                return;

            // Every string in the name input is tried; the loop stops at the first match so
            // DocumentModified runs once.
            foreach (var filter in Params.Input[0].VolatileData.AllData(true).OfType<GH_String>())
                if (PassFilter(e.NewState, filter.Value) || e.OldState is object && PassFilter(e.OldState, filter.Value))
                {
                    DocumentModified(e.Document);
                    break;
                }
        }

        #endregion
    }


    /// <summary>
    /// Outputs the hatch patterns of the active document that pass the name filter and are not
    /// deleted; it adds no table event handler of its own.
    /// </summary>
    public class QueryModelHatches : QueryModelComponent
    {
        #region Fields

        private static readonly ParamDefinition[] inputs = new[]
        {
            new ParamDefinition(
                new Param_String { Name = "Name", NickName = "N", Description = "An optional name filter. A wildcard (*) input will return all available geometry.", Optional = true }.SetDefaultValue("*"),
                ParamRelevance.Binding
                ),
        };

        private static readonly ParamDefinition[] outputs = new[]
        {
            new ParamDefinition(
                new Param_ModelHatchPattern { Name =  "Hatch Patterns", NickName = "P", Description = "The resultant list of available hatch patterns in the model.", Access = GH_ParamAccess.list },
                ParamRelevance.Binding
                ),
        };

        #endregion

        #region Properties

        public override Guid ComponentGuid => new Guid("FF5D442A-44F2-4631-9295-DBB43EFECB7A");

        /// <summary>
        /// Tertiary exposure puts this component in the third group of the Drafting subcategory.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        protected override Bitmap Icon => UIUtility.LoadSVG("QueryHatches");

        #endregion

        #region Constructors

        public QueryModelHatches()
            : base("Query Model Hatch Patterns", "Hatches",
                  "Query a Rhino document for all available hatch patterns",
                  ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
        {
        }

        #endregion

        #region ZuiComponent

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Same flow as the other queries: with no document or no readable name, output 0 stays
        /// unset.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Read inputs
            if (!(Instances.ActiveRhinoDoc is RhinoDoc doc))
                return;

            var index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name))
                return;


            // Compute result
            DA.SetDataList(0, doc.HatchPatterns.Where(x => !x.IsDeleted && PassFilter(x, name)).TakeWhileIsNotEscapeKeyDown(this).Select(x => new GH_ModelHatchPattern(x.Id)));
        }

        #endregion
    }


    /// <summary>
    /// Outputs the annotation (dimension) styles of the active document that pass the name filter
    /// and are not deleted, and refreshes on relevant style table changes.
    /// </summary>
    public class QueryModelDimensionStyles : QueryModelComponent
    {
        #region Fields

        private static readonly ParamDefinition[] inputs = new[]
        {
            new ParamDefinition(
                new Param_String { Name = "Name", NickName = "N", Description = "An optional name filter. A wildcard (*) input will return all available geometry.", Optional = true }.SetDefaultValue("*"),
                ParamRelevance.Binding
                ),
        };

        private static readonly ParamDefinition[] outputs = new[]
        {
            new ParamDefinition(
                new Param_ModelDimensionStyle { Name =  "Annotation Styles", NickName = "As", Description = "The resultant list of available annotation styles in the model.", Access = GH_ParamAccess.list },
                ParamRelevance.Binding
                ),
        };

        #endregion

        #region Properties

        public override Guid ComponentGuid => new Guid("0233A5E5-91D3-4CD6-BE0F-6D7CE5DE3202");

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        protected override Bitmap Icon => UIUtility.LoadSVG("QueryDimesionStyles");

        #endregion

        #region Constructors

        /// <summary>
        /// The subcategory is the literal "Annotations" rather than a ModuleOptions value.
        /// </summary>
        public QueryModelDimensionStyles()
            : base("Query Annotation Styles", "Styles",
                  "Query a Rhino document for all available annotation styles",
                  ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        #endregion

        #region ZuiComponent

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Read inputs
            if (!(Instances.ActiveRhinoDoc is RhinoDoc doc))
                return;

            var index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name))
                return;


            // Compute result
            DA.SetDataList(0, doc.DimStyles.Where(x => !x.IsDeleted && PassFilter(x, name)).TakeWhileIsNotEscapeKeyDown(this).Select(x => new GH_ModelDimensionStyle(x.Id)));
        }

        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();
            RhinoDoc.DimensionStyleTableEvent += DimensionStyleTableEvent;
        }
        protected override void RemoveModelHandlers()
        {
            RhinoDoc.DimensionStyleTableEvent -= DimensionStyleTableEvent;
            base.RemoveModelHandlers();
        }

        /// <summary>
        /// A style change triggers DocumentModified when its new state, or its non-null old state,
        /// matches any current filter string.
        /// </summary>
        private void DimensionStyleTableEvent(object sender, DimStyleTableEventArgs e)
        {
            // Event types ordered after Modified in DimensionStyleTableEventType return without
            // invalidating.
            if (e.EventType > DimensionStyleTableEventType.Modified)
                return;

            foreach (var filter in Params.Input[0].VolatileData.AllData(true).OfType<GH_String>())
                if (PassFilter(e.NewState, filter.Value) || e.OldState is object && PassFilter(e.OldState, filter.Value))
                {
                    DocumentModified(e.Document);
                    break;
                }
        }

        #endregion
    }


    /// <summary>
    /// Outputs the render materials of the active document that pass the name filter, and refreshes
    /// when render content is added, deleted or changed in a way that touches the filter.
    /// </summary>
    public class QueryModelMaterials : QueryModelComponent
    {
        #region Fields

        private static readonly ParamDefinition[] inputs = new[]
        {
            new ParamDefinition(
                new Param_String { Name = "Name", NickName = "N", Description = "An optional name filter. A wildcard (*) input will return all available geometry.", Optional = true }.SetDefaultValue("*"),
                ParamRelevance.Binding
                ),
        };

        private static readonly ParamDefinition[] outputs = new[]
        {
            new ParamDefinition(
                new Param_ModelRenderMaterial { Name =  "Materials", NickName = "M", Description = "The resultant list of available materials in the model.", Access = GH_ParamAccess.list },
                ParamRelevance.Binding
                ),
        };

        #endregion

        #region Properties

        public override Guid ComponentGuid => new Guid("B4804676-05F8-4EDD-80AC-7C7227066A6B");

        public override GH_Exposure Exposure => GH_Exposure.primary;

        protected override Bitmap Icon => UIUtility.LoadSVG("QueryMaterials");

        #endregion

        #region Constructors

        /// <summary>
        /// The subcategory is the literal "Render".
        /// </summary>
        public QueryModelMaterials()
            : base("Query Model Materials", "Materials",
                  "Query a Rhino document for all available render materials",
                  ModuleOptions.ComponentsCategory, "Render")
        {
        }

        #endregion

        #region ZuiComponent

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Read inputs
            if (!(Instances.ActiveRhinoDoc is RhinoDoc doc))
                return;

            var index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name))
                return;


            // Compute result
            DA.SetDataList(0, doc.RenderMaterials.Where(x => PassFilter(x, name)).TakeWhileIsNotEscapeKeyDown(this).Select(x => new GH_ModelRenderMaterial(x.Id)));
        }

        /// <summary>
        /// Three static RenderContent events are hooked; RemoveModelHandlers detaches them in
        /// reverse order before calling the base.
        /// </summary>
        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();
            RenderContent.ContentAdded += RenderContentAdded;
            RenderContent.ContentDeleted += RenderContentDeleted;
            RenderContent.ContentChanged += RenderContentEvent;
        }
        protected override void RemoveModelHandlers()
        {
            RenderContent.ContentChanged -= RenderContentEvent;
            RenderContent.ContentDeleted -= RenderContentDeleted;
            RenderContent.ContentAdded -= RenderContentAdded;
            base.RemoveModelHandlers();
        }

        /// <summary>
        /// An addition has no previous content, so null is passed as the old content and only the
        /// new content can match.
        /// </summary>
        private void RenderContentAdded(object sender, RenderContentEventArgs e) => RenderContentTableEvent(e.Document, e.Content, null);
        /// <summary>
        /// A deletion passes the removed content as the old content and null as the new one.
        /// </summary>
        private void RenderContentDeleted(object sender, RenderContentEventArgs e) => RenderContentTableEvent(e.Document, null, e.Content);
        /// <summary>
        /// A change passes both the new and the previous content, so a material that stops matching
        /// after the change still triggers a refresh.
        /// </summary>
        private void RenderContentEvent(object sender, RenderContentChangedEventArgs e) => RenderContentTableEvent(e.Document, e.Content, e.OldContent);
        /// <summary>
        /// Shared by the three event handlers; refreshes the document once when either content
        /// passes any filter string held by the name input.
        /// </summary>
        private void RenderContentTableEvent(RhinoDoc doc, RenderContent newContent, RenderContent oldContent)
        {
            foreach (var filter in Params.Input[0].VolatileData.AllData(true).OfType<GH_String>())
                if (PassFilter(newContent, filter.Value) || oldContent is object && PassFilter(oldContent, filter.Value))
                {
                    DocumentModified(doc);
                    break;
                }
        }

        #endregion
    }
}
