/*
 * Splits an object's section attributes into their style source and model section style, or builds
 * them from those parts. SolveInstance reads the three inputs by the names in the `inputs` array,
 * in array order. It rejects a source integer that is not a defined enum member. A supplied source
 * or section style replaces the incoming section attributes as a whole. The result, its source and
 * its style go to the outputs in `outputs` order. VariableParameterMaintenance gives the Source
 * input labelled choices, including the clipping plane option.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino.DocObjects;
using IOComponents.Properties;
using Grasshopper.Rhinoceros.Drafting.Params;
using static Grasshopper.Rhinoceros.Drafting.ObjectSectionStyle;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectSectionStyle :
        ZuiComponent
    {
        /// <summary>
        /// Every input is optional. The order here matters because SolveInstance steps through this
        /// array with a counter to find each input's name.
        /// </summary>
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_ObjectSectionStyle()
            {
                Name        = "Section",
                NickName    = "S",
                Description = "Object Section Attributes",
                Optional    = true
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name          = "Source",
                NickName      = "S",
                Description   = "Section style source:\r\n" +
                $"{ObjectSectionAttributesSource.FromLayer:D}) By Layer\r\n" +
                $"{ObjectSectionAttributesSource.FromObject:D}) By Object\r\n" +
                $"{ObjectSectionAttributesSource.FromParent:D}) By Parent\r\n" +
                $"{ObjectSectionAttributesSource.FromSectioner:D}) By Clipping Plane",
                Optional      = true
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelSectionStyle()
            {
                Name        = "Section Style",
                NickName    = "Ss",
                Description = "The Rhino model section style",
                Optional    = true
            }
            , ParamRelevance.Primary),
        };

        /// <summary>
        /// The outputs mirror the inputs, so one component both decomposes and rebuilds section
        /// attributes.
        /// </summary>
        private static readonly ParamDefinition[] outputs = {
            new ParamDefinition(new Param_ObjectSectionStyle()
            {
                Name        = "Section",
                NickName    = "S",
                Description = "Object Section Attributes"
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name          = "Source",
                NickName      = "S",
                Description   = "Section style source:\r\n" +
                $"{ObjectSectionAttributesSource.FromLayer:D}) By Layer\r\n" +
                $"{ObjectSectionAttributesSource.FromObject:D}) By Object\r\n" +
                $"{ObjectSectionAttributesSource.FromParent:D}) By Parent\r\n" +
                $"{ObjectSectionAttributesSource.FromSectioner:D}) By Clipping Plane"
            }
            , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelSectionStyle()
            {
                Name        = "Section Style",
                NickName    = "ss",
                Description = "The Rhino model section style",
            }
            , ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

        /// <summary>
        /// Existing definitions locate this component by this GUID, so it must stay the same.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{9c4d1a75-66d1-412b-b230-e5cfd84d1f6e}");

        protected override System.Drawing.Bitmap Icon => Resources.ObjectSectionStyle_24x24;

        public Component_ObjectSectionStyle()
            : base("Section Attributes", "Section", "Object section style attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // A missing Source input yields -1 here and the named values are then skipped.
            var index = Params.IndexOfInputParam("Source");

            if (index >= 0 && Params.Input[index] is Param_Integer i)
            {
                // Clearing before adding keeps each maintenance pass from appending a second set
                // of labels.
                i.ClearNamedValues();
                i.AddNamedValue("By Layer", 0);
                i.AddNamedValue("By Object", 1);
                i.AddNamedValue("By Parent", 2);
                i.AddNamedValue("By Clipping Plane", 3);
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The post-increment walks `inputs` in declaration order. Each read below depends on
            // that order matching the order of the variables.
            var index = 0;

            if (!TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Rhinoceros.Drafting.ObjectSectionStyle section))
                return;

            TryGetData(DA, inputs[index++].Param.Name, out ObjectSectionAttributesSource? source);
            TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Rhinoceros.Drafting.ModelSectionStyle mdlSectionStyle);

            // A Source integer that matches no member of ObjectSectionAttributesSource sets an
            // error and leaves all outputs empty.
            if (source.HasValue && !Enum.IsDefined(typeof(ObjectSectionAttributesSource), source.Value))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{source}' is not a valid drafting section style source value");
                return;
            }

            // Supplying a source, a style or both builds a fresh Value from just those parts, and
            // the incoming section is discarded. For example, a style with no source becomes
            // FromObject with that style. A source with no style keeps that source and a null
            // style.
            if (AnyHasValue(source, mdlSectionStyle))
                section = new Value(source ?? ObjectSectionAttributesSource.FromObject, mdlSectionStyle);

            // Reached with no incoming section and no parts supplied. Nothing is output.
            if (section is null) return;

            var i = 0;

            // The outputs are filled in `outputs` order. Each value is passed as a delegate, which
            // TrySetData invokes.
            TrySetData(DA, outputs[i++].Param.Name, () => section);
            TrySetData(DA, outputs[i++].Param.Name, () => section.Source);
            TrySetData(DA, outputs[i++].Param.Name, () => section.SectionStyle);
        }
    }
}
