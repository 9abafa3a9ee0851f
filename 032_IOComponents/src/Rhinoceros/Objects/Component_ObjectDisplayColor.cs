/*
 * Composes or decomposes an object's display colour, which pairs a colour source with a colour.
 * SolveInstance takes the incoming display colour and, if a source or a colour is supplied,
 * replaces it with a new value built from those inputs. It then rejects a source that is not an
 * ObjectColorSource member, and otherwise writes the display colour, its source and its colour.
 * VariableParameterMaintenance attaches named values to the Source input so its options appear by
 * name.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using END = Grasshopper.Rhinoceros.ModelData;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectDisplayColor : ZuiComponent
    {
        #region Inputs / Outputs

        /// <summary>
        /// The D format prints each enum member as its integer value, so the listed numbers are
        /// what a user types into the integer Source input. They match the named values added in
        /// VariableParameterMaintenance.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_ObjectDisplayColor
                {
                    Name = "Display Colour",
                    NickName = "Dc",
                    Description = "Object Display Colour",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer
                {
                    Name = "Source",
                    NickName = "S",
                    Description =
                        "Colour Source:\r\n" +
                        $"{ObjectColorSource.ColorFromLayer:D}) By Layer\r\n" +
                        $"{ObjectColorSource.ColorFromObject:D}) By Object\r\n" +
                        $"{ObjectColorSource.ColorFromMaterial:D}) By Material\r\n" +
                        $"{ObjectColorSource.ColorFromParent:D}) By Parent",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Colour
                {
                    Name = "Colour",
                    NickName = "C",
                    Description = "Colour",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
        };

        /// <summary>
        /// Mirrors the inputs so the component works in both directions. SolveInstance writes these
        /// by an incrementing index in this order.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_ObjectDisplayColor
                {
                    Name = "Display Colour",
                    NickName = "Dc",
                    Description = "Object Display Colour"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer
                {
                    Name = "Source",
                    NickName = "S",
                    Description =
                        "Colour Source:\r\n" +
                        $"{ObjectColorSource.ColorFromLayer:D}) By Layer\r\n" +
                        $"{ObjectColorSource.ColorFromObject:D}) By Object\r\n" +
                        $"{ObjectColorSource.ColorFromMaterial:D}) By Material\r\n" +
                        $"{ObjectColorSource.ColorFromParent:D}) By Parent"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Colour
                {
                    Name = "Colour",
                    NickName = "C",
                    Description = "Colour"
                },
                ParamRelevance.Primary
            ),
        };

        #endregion

        #region ZuiComponent interface

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        public override Guid ComponentGuid => new Guid("{7fe5b7ab-f156-48e2-bc80-b97a046e109f}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("DisplayColorAttribute");

        public Component_ObjectDisplayColor()
            : base
            (
                "Display Colour",
                "Display Colour",
                "Object display colour attributes",
                ModuleOptions.ComponentsCategory,
                ModuleOptions.ObjectDisplayAttributes
            )
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        public override void VariableParameterMaintenance()
        {
            // The named values are rebuilt after the base maintenance runs on the parameters.
            base.VariableParameterMaintenance();

            // The Source input is found by name and then by type, so renaming it or changing its
            // parameter type makes this step silently do nothing.
            int sourceIndex = Params.IndexOfInputParam("Source");
            if (sourceIndex >= 0 && Params.Input[sourceIndex] is Param_Integer sourceParam)
            {
                // Clearing first keeps the named values from piling up when this method runs more
                // than once.
                sourceParam.ClearNamedValues();
                sourceParam.AddNamedValue("By Layer", (int)ObjectColorSource.ColorFromLayer);
                sourceParam.AddNamedValue("By Object", (int)ObjectColorSource.ColorFromObject);
                sourceParam.AddNamedValue("By Material", (int)ObjectColorSource.ColorFromMaterial);
                sourceParam.AddNamedValue("By Parent", (int)ObjectColorSource.ColorFromParent);
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;
            // If reading the Display Colour input reports failure, the solve stops with no outputs
            // set.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ObjectDisplayColor displayColor))
                return;

            // Read as a nullable enum from an integer input. Nothing here limits it to defined
            // members, which is why the check below is needed.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ObjectColorSource? colorSource);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Color? color);

            // Supplying either part replaces the incoming display colour entirely rather than
            // editing it. A missing source becomes ColorFromObject, and a missing colour becomes
            // the default Color value. For example, Source = ColorFromLayer with no Colour yields
            // (ColorFromLayer, default colour), which discards the colour the Display Colour input
            // carried.
            if (colorSource.HasValue || color.HasValue)
                displayColor = new ObjectDisplayColor.Value(colorSource ?? ObjectColorSource.ColorFromObject, (ModelColor) color.GetValueOrDefault());

            // An integer that matches no ObjectColorSource member produces a warning and returns,
            // leaving every output unset.
            if (!(displayColor is null) && !Enum.IsDefined(typeof(ObjectColorSource), displayColor.Source))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{displayColor.Source}' is not a valid display color source value");
                return;
            }

            int outputIndex = 0;
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => displayColor);
            // The null-conditional accesses let a null display colour reach the Source and Colour
            // outputs as null instead of throwing here.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => displayColor?.Source);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => displayColor?.Color);
        }

        #endregion
    }
}
