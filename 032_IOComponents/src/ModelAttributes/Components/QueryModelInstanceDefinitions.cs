/*
 * Lists the block definitions of the active Rhino document whose names pass a name filter, and
 * keeps that list current. SolveInstance reads the single filter input and emits the ids of
 * matching definitions that are not deleted. The handler attached in AddModelHandlers watches the
 * definition table and calls DocumentModified only when a changed definition, before or after the
 * change, passes one of the current filter strings. RemoveModelHandlers detaches it.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.DocObjects.Tables;

namespace IOComponents.ModelAttributes.Components
{
    public class QueryModelInstanceDefinitions : QueryModelComponent
    {
        /// <summary>
        /// This array is shared by every instance of the component, and the table handler reads
        /// Params.Input[0] as this Name filter, so it has to stay first.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        [
            new(new Param_String
                {
                    Name = @"Name",
                    NickName = @"N",
                    Description = @"An optional name filter. A wildcard (*) input will return all available geometry.",
                    Optional = true
                }.SetDefaultValue<GH_String>("*"),
                ParamRelevance.Binding)
        ];

        private static readonly ParamDefinition[] outputs =
        [
            new(new Param_ModelInstanceDefinition
            {
                Name = @"Block Definitions",
                NickName = @"Bd",
                Description = @"The resultant list of available block definitions in the model.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Binding)
        ];

        /// <summary>
        /// Grasshopper identifies the component in saved files by this id, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{960a32ab-3e64-4075-855d-df701ee924e7}");
        public override GH_Exposure Exposure => GH_Exposure.tertiary;
        protected override Bitmap Icon => UIUtility.LoadSVG("QueryBlockDefinitions");

        public QueryModelInstanceDefinitions()
          : base("Query Model Block Definitions", "Block Definition", "Query a Rhino document for all available block definitions",
              ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var doc = Instances.ActiveRhinoDoc;
            // With no active document there is nothing to query, and the output is left unset.
            if (doc is null) return;

            int i = 0;

            // The post-increment reads the name of inputs[0] and leaves i at 1. A failed read
            // returns before any output is written.
            if (!TryGetData(DA, inputs[i++].Param.Name, out string namefilter)) return;

            // Deleted definitions that are still in the table are dropped. Each match is emitted
            // as a GH_ModelInstanceDefinition built from its Id rather than from the table entry
            // itself.
            DA.SetDataList(0,
                doc.InstanceDefinitions.Where(x => !x.IsDeleted && PassFilter(x, namefilter)).TakeWhileIsNotEscapeKeyDown(this)
                    .Select(x => new GH_ModelInstanceDefinition(x.Id)));
        }

        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();

            RhinoDoc.InstanceDefinitionTableEvent += InstanceDefinitionTableEvent;
        }

        protected override void RemoveModelHandlers()
        {
            RhinoDoc.InstanceDefinitionTableEvent -= InstanceDefinitionTableEvent;

            base.RemoveModelHandlers();
        }

        private void InstanceDefinitionTableEvent(object sender, InstanceDefinitionTableEventArgs e)
        {
            // Event types that come after Modified in the enum are ignored, so only those up to
            // and including Modified can trigger a refresh.
            if (e.EventType > InstanceDefinitionTableEventType.Modified)
            {
                return;
            }

            var data = Params.Input[0].VolatileData.AllData(true);
            foreach (var filter_goo in data)
            {
                // The old state is tested as well. A definition renamed from a name the filter
                // accepts to one it rejects therefore still refreshes the output, and the renamed
                // definition drops out.
                if (PassFilter(e.NewState, ((GH_String)filter_goo).Value) ||
                  (e.OldState != null && PassFilter(e.OldState, ((GH_String)filter_goo).Value)))
                {
                    DocumentModified(e.Document);
                    return;
                }
            }
        }
    }
}
