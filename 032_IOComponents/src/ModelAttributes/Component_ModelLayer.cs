/*
 * Builds or edits a model layer: the starting point is an incoming layer or a blank attribute set,
 * and each supplied property input overrides the matching attribute. The result is then emitted
 * together with each of its properties. Inputs and outputs are read and written positionally
 * through the static definition arrays. Attribute editing runs only while the component shows more
 * than one input; with only the Layer input, the incoming layer passes straight through to the
 * outputs.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
    public class Component_ModelLayer : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by running index, so the order here must match the order of
        /// the reads in SolveInstance.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
        new ParamDefinition(
              new Param_ModelLayer() { Name = "Layer", NickName = "L", Description = "Model Layer definition", Optional = true }),
        new ParamDefinition(
              new Param_String() { Name = "Name", NickName = "N", Description = "Layer name", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(
              new Param_Boolean() { Name = "Hidden", NickName = "H", Description = "Hidden", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(
              new Param_Boolean() { Name = "Locked", NickName = "Lc", Description = "Locked", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_Colour() { Name = "Display Colour", NickName = "Dc", Description = "Display Colour", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(
              new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "Layer Material", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_ModelLinetype() { Name = "Linetype", NickName = "Lt", Description = "Linetype", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_Colour() { Name = "Print Colour", NickName = "Pc", Description = "Layer Print Colour", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_ModelLineWeight() { Name = "Print Width", NickName = "Pw", Description = "Layer Print Width", Optional = true }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Same order as the inputs, so each output reports the property that the input at the same
        /// index sets.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
        new ParamDefinition(
              new Param_ModelLayer() { Name = "Layer", NickName = "L", Description = "Model Layer definition" }),
        new ParamDefinition(
              new Param_String() { Name = "Name", NickName = "N", Description = "Layer name"}, ParamRelevance.Primary),
        new ParamDefinition(
              new Param_Boolean() { Name = "Hidden", NickName = "H", Description = "Hidden"}, ParamRelevance.Primary),
        new ParamDefinition(
              new Param_Boolean() { Name = "Locked", NickName = "Lc", Description = "Locked"}, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_Colour() { Name = "Display Colour", NickName = "Dc", Description = "Display Colour"}, ParamRelevance.Primary),
        new ParamDefinition(
              new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "Layer Material" }, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_ModelLinetype() { Name = "Linetype", NickName = "Lt", Description = "Linetype" }, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_Colour() { Name = "Print Colour", NickName = "Pc", Description = "Layer Print Colour" }, ParamRelevance.Primary),
          new ParamDefinition(
              new Param_ModelLineWeight() { Name = "Print Width", NickName = "Pw", Description = "Layer Print Width" }, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary;
        public override Guid ComponentGuid => new Guid("{b4610792-5911-4b2e-b564-724d9b5b1494}");
        protected override Bitmap Icon => UIUtility.LoadSVG("LayerAttribute");

        /***************************************************/

        public Component_ModelLayer()
          : base("Model Layer", "Layer", "Model Layer", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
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

            // The solve stops, with no outputs set, when either of the first two reads fails.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_ModelLayer m_layer))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string m_name))
                return;

            // The remaining reads use nullable or reference types so that "not supplied" stays
            // distinguishable from false, zero or black.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? m_hidden);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? m_locked);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Color? m_displayColor);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_ModelRenderMaterial m_material);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_ModelLinetype m_linetype);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Color? m_printColor);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? m_printWidth);

            // A layer can be output only when there is something to start from or to name: an
            // incoming layer, a name, or both.
            bool valid = !(m_layer is null && m_name is null);

            // Params.Input.Count is the number of input parameters currently on the component, not
            // the number of values supplied.
            if (Params.Input.Count > 1)
            {
                if (!valid)
                {
                    // The remark appears only when at least one input has a wire connected, so an
                    // untouched component stays quiet.
                    if (Params.Input.Sum(x => x.SourceCount) > 0)
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"Assign a text to '{inputs[1].Param.Name}' input in order to create a new layer.");
                }

                // A supplied name is checked before any attribute is built, so an invalid name
                // produces an error and no outputs.
                if (m_name != null && !ModelComponent.IsValidComponentName(m_name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{m_name}' is not a valid layer name.");
                    return;
                }

                // Starts from the incoming layer's attributes, so unsupplied properties keep their
                // current values; with no layer, it starts from empty attributes.
                GH_ModelLayer.Attributes m_attributes = m_layer?.ToAttributes() ?? new GH_ModelLayer.Attributes();

                // Each property is overwritten only when its input has a value. For example, with
                // only Hidden set to true, just Hidden changes, and the name, colours and the rest
                // carry over.
                if (m_name != null)
                    m_attributes.Name = m_name;
                if (m_hidden.HasValue)
                    m_attributes.Hidden = m_hidden;
                if (m_locked.HasValue)
                    m_attributes.Locked = m_locked;
                if (m_displayColor.HasValue)
                    m_attributes.DisplayColor = m_displayColor;
                if (m_material != null)
                    m_attributes.Material = m_material;
                if (m_linetype != null)
                    m_attributes.Linetype = m_linetype;
                // Print Colour is stored as DraftingColor and Print Width as LineWeight; the
                // outputs below read them back under the same names.
                if (m_printColor.HasValue)
                    m_attributes.DraftingColor = m_printColor;
                if (m_printWidth.HasValue)
                    m_attributes.LineWeight = m_printWidth;

                // The as cast leaves m_layer null if ToGoo returns anything other than a
                // GH_ModelLayer, and each output below then receives null.
                m_layer = m_attributes.ToGoo() as GH_ModelLayer;
            }

            int outputIndex = 0;

            // Only the Layer output is gated by valid; the property outputs read m_layer directly
            // and are null only when m_layer itself is null.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => valid ? m_layer : null);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.Name);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.Hidden);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.Locked);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.DisplayColor);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.Material);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.Linetype);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.DraftingColor);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_layer?.LineWeight);
        }
    }
}
