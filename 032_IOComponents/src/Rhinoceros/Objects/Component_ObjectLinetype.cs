/*
 * Reads an object linetype attribute or builds a new one, then splits it into its parts.
 * SolveInstance takes the linetype value from the first input. If a source or a model linetype is
 * also supplied, it swaps that value for a new one built from those two. It then writes the whole
 * value, its source and its linetype to three outputs. VariableParameterMaintenance attaches named
 * choices to the Source integer input so a source can be picked by name.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectLinetype : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these entries by a running index, so they must stay in the order
        /// Linetype, Source, Model Linetype. The Source description prints each enum member with
        /// its decimal value through the D format.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ObjectDraftingLinetype {Name = "Linetype", NickName = "L", Description = "Object Linetype", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer {Name = "Source", NickName = "S", Description = "Linetype Source:\r\n" + $"{ObjectLinetypeSource.ByLayer:D}) By Layer\r\n" + $"{ObjectLinetypeSource.ByObject:D}) By Object\r\n" + $"{ObjectLinetypeSource.ByParent:D}) By Parent", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLinetype {Name = "Model Linetype", NickName = "L", Description = "The Rhino model linetype", Optional = true}, ParamRelevance.Primary),
        };

        /// <summary>
        /// Outputs mirror the inputs one to one, and SolveInstance writes them with a running index
        /// in this same order.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ObjectDraftingLinetype {Name = "Linetype", NickName = "L", Description = "Object Linetype"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer {Name = "Source", NickName = "S", Description = "Linetype Source:\r\n" + $"{ObjectLinetypeSource.ByLayer:D}) By Layer\r\n" + $"{ObjectLinetypeSource.ByObject:D}) By Object\r\n" + $"{ObjectLinetypeSource.ByParent:D}) By Parent"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLinetype {Name = "Model Linetype", NickName = "L", Description = "The Rhino model linetype"}, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        public override Guid ComponentGuid => new Guid("{41995f16-087e-425a-97c4-ec4fa0f78e1c}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("DraftingLinetypeAttribute");

        public Component_ObjectLinetype() : base("Object Linetype", "Object Linetype", "Object linetype attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectDraftingAttributes)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();
            // The lookup is by name, so renaming the Source parameter would leave it without named
            // values and raise no error.
            var source = Params.IndexOfInputParam("Source");
            if (source >= 0)
                if (Params.Input[source] is Param_Integer integer)
                {
                    // Clearing first stops the named values from being added again each time
                    // maintenance runs.
                    integer.ClearNamedValues();
                    integer.AddNamedValue("By Layer", (int) ObjectLinetypeSource.ByLayer);
                    integer.AddNamedValue("By Object", (int) ObjectLinetypeSource.ByObject);
                    integer.AddNamedValue("By Parent", (int) ObjectLinetypeSource.ByParent);
                }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var i = 0;
            // If TryGetData reports false for the base linetype input, the solve ends and no
            // output is set.
            if (!TryGetData(DA, inputs[i++].Param.Name, out ObjectDraftingLinetype draftingLinetype))
                return;

            // The return values are ignored here; only whether source and modelLinetype end up
            // holding a value matters below.
            TryGetData<ObjectLinetypeSource>(DA, inputs[i++].Param.Name, out var source);
            TryGetData(DA, inputs[i++].Param.Name, out ModelLinetype modelLinetype);

            #region Argument checking

            // An integer that matches no member of the source enum is reported as an error and
            // ends the solve, so it is never passed into a new value.
            if (source.HasValue && !Enum.IsDefined(typeof(ObjectLinetypeSource), source.Value))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
                    $"'{source}' is not a valid drafting lintype source value");
                return;
            }

            // A supplied override replaces the incoming linetype value outright rather than
            // merging with it. With only a model linetype given, the source defaults to ByObject.
            if (AnyHasValue(source, modelLinetype))
                draftingLinetype = new ObjectDraftingLinetype.Value(source ?? ObjectLinetypeSource.ByObject, modelLinetype);

            #endregion

            // When there is no value to report, every output is left unset.
            if (draftingLinetype != null)
            {
                var o = 0;
                // Each output value is handed over as a lambda, so the property is read inside
                // TrySetData rather than here.
                TrySetData(DA, outputs[o++].Param.Name, () => draftingLinetype);
                TrySetData(DA, outputs[o++].Param.Name, () => draftingLinetype.Source);
                TrySetData(DA, outputs[o++].Param.Name, () => draftingLinetype.Linetype);
            }
        }
    }
}
