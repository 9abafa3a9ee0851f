/*
 * Splits an object render material into its material source and model material, or builds one from
 * them. SolveInstance reads the three inputs by the names in the `inputs` array, in array order.
 * It checks that the source integer names a defined enum member. A supplied source or model
 * material replaces the incoming object material completely. The result and its two parts go to
 * the outputs in the order of the `outputs` array. VariableParameterMaintenance puts labelled
 * choices on the Source input.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino.DocObjects;
using IOComponents.Extensions;
using IOComponents.Properties;
using static Grasshopper.Rhinoceros.Render.Params;
using static Grasshopper.Rhinoceros.Render.ObjectRenderMaterial;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectRenderMaterial :
        ZuiComponent
    {
        /// <summary>
        /// All three inputs are optional. SolveInstance reads them by walking this array with a
        /// running index, so reordering entries changes which input feeds which variable.
        /// </summary>
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_ObjectRenderMaterial()
            {
                Name        = "Object Material",
                NickName    = "Om",
                Description = "Object Render Material",
                Optional    = true
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name          = "Source",
                NickName      = "S",
                Description   = "Material Source:\r\n" +
                $"{ObjectMaterialSource.MaterialFromLayer:D}) By Layer\r\n" +
                $"{ObjectMaterialSource.MaterialFromObject:D}) By Object\r\n" +
                $"{ObjectMaterialSource.MaterialFromParent:D}) By Parent",
                Optional      = true
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderMaterial()
            {
                Name        = "Material",
                NickName    = "M",
                Description = "Model Material",
                Optional    = true
            }
            , ParamRelevance.Primary),
        };

        /// <summary>
        /// The outputs repeat the input layout, so the component can take an object material apart
        /// or pass a rebuilt one on.
        /// </summary>
        private static readonly ParamDefinition[] outputs = {
            new ParamDefinition(new Param_ObjectRenderMaterial()
            {
                Name        = "Object Material",
                NickName    = "Om",
                Description = "Object Render Material",
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name          = "Source",
                NickName      = "S",
                Description   = "Material Source:\r\n" +
                $"{ObjectMaterialSource.MaterialFromLayer:D}) By Layer\r\n" +
                $"{ObjectMaterialSource.MaterialFromObject:D}) By Object\r\n" +
                $"{ObjectMaterialSource.MaterialFromParent:D}) By Parent",
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderMaterial()
            {
                Name        = "Material",
                NickName    = "M",
                Description = "Model Material",
            }
            , ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.quinary;

        /// <summary>
        /// Saved definitions find this component by this GUID, so changing it stops existing
        /// documents from loading it.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{2846E179-728A-4146-B0CE-A33E7D591873}");

        protected override System.Drawing.Bitmap Icon => Resources.ObjectRenderMaterial_24x24;

        public Component_ObjectRenderMaterial()
            : base("Object Material", "Object Material", "Object render material attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // IndexOfInputParam returns -1 when no input carries this name, which the `index >= 0`
            // test guards against.
            var index = Params.IndexOfInputParam("Source");

            if (index >= 0 && Params.Input[index] is Param_Integer i)
            {
                // Clearing first keeps repeated maintenance calls from stacking duplicate entries
                // in the named-value list.
                i.ClearNamedValues();
                i.AddNamedValue("By Layer", 0);
                i.AddNamedValue("By Object", 1);
                i.AddNamedValue("By Parent", 3);
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The post-increment moves to the next `inputs` entry on each read, tying the reads
            // below to the array's order.
            var index = 0;

            if (!TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Rhinoceros.Render.ObjectRenderMaterial material))
                return;

            TryGetData(DA, inputs[index++].Param.Name, out ObjectMaterialSource? source);
            TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Rhinoceros.Render.ModelRenderMaterial mdlMaterial);

            // A Source integer with no matching enum member, such as a value outside the listed
            // ones, stops the solve with an error before any output is set.
            if (source.HasValue && !Enum.IsDefined(typeof(ObjectMaterialSource), source.Value))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{source}' is not a valid drafting material source value");
                return;
            }

            // If either part is supplied, a new Value is built from the supplied parts alone and
            // the incoming material is discarded. For example, a model material with no source
            // gives MaterialFromObject plus that material, and a source alone gives that source
            // with a null material.
            if (AnyHasValue(source, mdlMaterial))
                material = new Value(source ?? ObjectMaterialSource.MaterialFromObject, mdlMaterial);

            // With no incoming material and no parts supplied, every output is left unset.
            if (material is null) return;

            var i = 0;

            // Each output value is handed over as a delegate, so the property reads happen inside
            // TrySetData.
            TrySetData(DA, outputs[i++].Param.Name, () => material);
            TrySetData(DA, outputs[i++].Param.Name, () => material.Source);
            TrySetData(DA, outputs[i++].Param.Name, () => material.Material);
        }
    }
}
