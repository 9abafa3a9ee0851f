/*
 * Turns one block instance into the model objects of its definition, with each object's geometry
 * moved by the instance's transform. SolveInstance reads and checks the input, then hands an
 * iterator to TrySetDataList, so objects are built one at a time as that sequence is enumerated.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.GH_ModelData;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;


namespace IOComponents.ModelAttributes
{
    public class Component_ExplodeInstanceReference : ZuiComponent
    {
        /// <summary>
        /// The only input is marked optional, so the component may solve without a connected block
        /// instance.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
          new ParamDefinition[] {
            new ParamDefinition(new Param_InstanceReference{ Name = "Block Instance", NickName = "Bi", Description = "Block Instance", Optional=true}),
          };

        /// <summary>
        /// List access because one instance yields many objects.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
          new ParamDefinition[] {
            new ParamDefinition(new Param_ModelObject{ Name = "Objects", NickName = "O", Description = "Model Objects", Access = GH_ParamAccess.list}),
          };

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{f0574152-cab4-49e4-8b48-f02326970625}");
        protected override Bitmap Icon => UIUtility.LoadSVG("ExplodeBlockInstance");

        public Component_ExplodeInstanceReference()
          : base("Explode Block Instance", "Explode Instance", "Explode Block Instance", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">
        /// The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputParamIndex = 0;
            GH_InstanceReference blockRef;
            // Index 0 is read before the increment, and a failed read returns with no output.
            if (!TryGetData(DA, inputs[inputParamIndex++].Param.Name, out blockRef)) { return; }
            // Null or invalid references stop here, before their definition is touched.
            if (blockRef == null || !blockRef.IsValid) { return; }

            // No definition, or a null object collection, ends the solve before the output is set.
            if (blockRef.InstanceDefinition?.Objects==null) { return; }

            int outputParamIndex = 0;
            // The lambda defers the call, and the iterator itself runs lazily, so exploding
            // happens only as the output sequence is enumerated.
            TrySetDataList(DA, outputs[outputParamIndex++].Param.Name, () => ExplodeBlockInstance(blockRef));
        }

        private IEnumerable<GH_ModelObject> ExplodeBlockInstance(GH_InstanceReference iref)
        {
            foreach (GH_ModelObject obj in iref.InstanceDefinition.Objects)
            {
                var attributes = obj.ToAttributes();

                // Transform geometry to the goo-instance
                var attrTransformedGeom = attributes.Geometry.DuplicateGeometry().Transform(iref.Value);
                attributes.Geometry = attrTransformedGeom;

                // The as cast gives null for any goo that is not a GH_ModelObject, so such entries
                // reach the output as null.
                yield return (attributes.ToGoo() as GH_ModelObject);
            }
        }
    }
}
