/*
 * Merges an object linetype attribute from a packed value and separate overrides, then splits the
 * result back into its parts. SolveInstance reads the packed Linetype input, the Source integer
 * and the Model Linetype. It starts from the packed value, or a default when none arrives, and
 * replaces Source and Value with whichever override inputs carry data. The merged Source is
 * checked against ObjectLinetypeSource before anything is written. The outputs then expose the
 * packed attribute, its source and its linetype.
 */
using System;
using System.Drawing;
using System.Reflection;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;

using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
    public class Component_ObjectLinetype : ZuiComponent
    {
        /// <summary>
        /// Loaded once for the type and shared by every instance through Icon.
        /// </summary>
        static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("DraftingLinetypeAttribute");

        /// <summary>
        /// Read by position in SolveInstance: slot 0 is the packed attribute, 1 the source and 2
        /// the model linetype, so reordering entries changes which value each read receives. The
        /// (int) casts put the enum's own integer values into the Source help text.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDraftingLinetype()
            {
                Name = "Linetype",
                NickName = "L",
                Description = "Object Linetype",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Source",
                NickName = "S",
                Description = $"Linetype Source:\r\n{(int)ObjectLinetypeSource.LinetypeFromLayer:D}) By Layer\r\n{(int)ObjectLinetypeSource.LinetypeFromObject:D}) By Object\r\n{(int)ObjectLinetypeSource.LinetypeFromParent:D}) By Parent",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLinetype()
            {
                Name = "Model Linetype",
                NickName = "L",
                Description = "The Rhino model linetype",
                Optional = true
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Kept in the same order as the inputs so the three TrySetData calls match these slots.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDraftingLinetype()
            {
                Name = "Linetype",
                NickName = "L",
                Description = "Object Linetype",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Source",
                NickName = "S",
                Description = $"Linetype Source:\r\n{(int)ObjectLinetypeSource.LinetypeFromLayer:D}) By Layer\r\n{(int)ObjectLinetypeSource.LinetypeFromObject:D}) By Object\r\n{(int)ObjectLinetypeSource.LinetypeFromParent:D}) By Parent",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLinetype()
            {
                Name = "Model Linetype",
                NickName = "L",
                Description = "The Rhino model linetype",
            }, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <summary>
        /// Grasshopper identifies the component type by this GUID in saved definitions, so the
        /// value must stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{41995f16-087e-425a-97c4-ec4fa0f78e1c}");

        protected override Bitmap Icon => _icon24x24;

        public Component_ObjectLinetype() : base("Object Linetype", "Object Linetype", "Object linetype attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingAttributes) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            GH_ObjectDraftingLinetype value_attributes;
            // Only this read can end the solve early; when TryGetData reports failure, no output
            // is set.
            if (!TryGetData(DA, inputs[index++].Param.Name, out value_attributes)) return;
            ObjectLinetypeSource? value_source;
            // A null result means no override; the return value is ignored because this input is
            // optional.
            TryGetData(DA, inputs[index++].Param.Name, out value_source);
            GH_ModelLinetype value_linetype;
            TryGetData(DA, inputs[index++].Param.Name, out value_linetype);

            // With no packed input, a default Attributes becomes the base, so the override inputs
            // alone can build a value.
            var attributes = value_attributes?.ToAttributes() ?? new GH_ObjectDraftingLinetype.Attributes();

            // Overrides are applied after the packed value, so an explicit Source or Model
            // Linetype input replaces the field carried in the packed attribute.
            if (value_source != null)
            {
                attributes.Source = value_source.Value;
            }

            if (value_linetype != null)
            {
                // The GH_ModelLinetype wrapper itself is stored as the value.
                attributes.Value = value_linetype;
            }

            // Validation runs after merging, so an undefined source is caught whether it came from
            // the Source input or from the packed attribute. An integer matching no enum member
            // raises a warning and leaves all outputs unset.
            if (!Enum.IsDefined(typeof(ObjectLinetypeSource), attributes.Source))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{attributes.Source}' is not a valid linetype source value");
                return;
            }

            // Reset so outputs are written in the slot order of the outputs array.
            index = 0;
            // Each value is handed over as a delegate for TrySetData to evaluate.
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Source);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Value);
        }
    }
}
