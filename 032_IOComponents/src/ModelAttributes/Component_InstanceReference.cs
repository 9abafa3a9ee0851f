/*
 * Builds or edits a block instance: an incoming instance, or a new one at the identity transform,
 * gets its transform and block definition replaced only by the inputs that are supplied. The
 * result is then emitted together with its current transform and definition. SolveInstance reads
 * the inputs and writes the outputs positionally, walking the static definition arrays with a
 * running index.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes
{
    public class Component_InstanceReference : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these entries by position, so reordering them changes which value
        /// each read receives.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
        new ParamDefinition(
        new Param_InstanceReference() { Name = "Block Instance", NickName = "Bi", Description = "Block Instance", Optional = true }, ParamRelevance.Binding),
        new ParamDefinition(
        new Param_Transform() { Name = "Transform", NickName = "T", Description = "Transform applied to Block Definition geometry\r\nPoint and Plane are also accepted.", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(
        new Param_ModelInstanceDefinition() { Name = "Block Definition", NickName = "Bd", Description = "Block Definition", Optional = true, Hidden = true }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Kept in the same order as the inputs, so each output mirrors the input at the same
        /// index.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
        new ParamDefinition(
        new Param_InstanceReference() { Name = "Block Instance", NickName = "Bi", Description = "Block Instance" }, ParamRelevance.Binding),
        new ParamDefinition(
        new Param_Transform() { Name = "Transform", NickName = "T", Description = "Transform applied to Block Definition geometry\r\nTransform converts also to Point and Plane."}, ParamRelevance.Primary),
        new ParamDefinition(
        new Param_ModelInstanceDefinition() { Name = "Block Definition", NickName = "Bd", Description = "Block Definition", Hidden = true}, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{6354d626-df14-488d-885d-ed51b2efe97f}");
        protected override Bitmap Icon => UIUtility.LoadSVG("InstanceReference");

        /***************************************************/

        public Component_InstanceReference()
          : base("Model Block Instance", "Block Instance", "Block Instance", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
        {
        }

        /***************************************************/
        /**** Protected Methods                         ****/
        /***************************************************/

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;

            // A failed read of the first input ends the solve with no outputs set; a successful
            // read may still leave the instance null, which is handled below.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_InstanceReference m_blockInstance))
                return;

            TryGetData(DA, inputs[inputIndex++].Param.Name, out Transform? m_transform);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_ModelInstanceDefinition m_blockDefinition);

            // Works on the result of DuplicateInstanceReference rather than on the input object;
            // with no instance supplied, it starts from a new one at the identity transform.
            m_blockInstance = m_blockInstance?.DuplicateInstanceReference() ?? new GH_InstanceReference(Transform.Identity);
            // Value holds the transform, so an unconnected Transform input keeps the incoming
            // instance's placement.
            m_blockInstance.Value = m_transform ?? m_blockInstance.Value;
            m_blockInstance.InstanceDefinition = m_blockDefinition ?? m_blockInstance.InstanceDefinition;

            int outputIndex = 0;

            // Outputs are passed as deferred lambdas, and all of them read the same edited
            // instance.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_blockInstance);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_blockInstance.Value);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_blockInstance.InstanceDefinition);
        }
    }
}
