/*
 * Sets whether a model layer is hidden in model viewports and on new details, then reports the
 * resulting layer and both flags. The inputs and outputs are fixed definition arrays that
 * SolveInstance walks in order, reading and writing each value by its parameter name. The layer is
 * edited by converting it to attributes, overwriting only the flags that were supplied, and
 * converting it back.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using static Grasshopper.Rhinoceros.ModelData;

namespace IOComponents.Rhinoceros.Model
{
    public class Component_HideModelLayer : ZuiComponent
    {
        /// <summary>
        /// Order matters: SolveInstance reads these by incrementing an index, so Layer must stay
        /// first, then Model, then New Detail.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelLayer()
            {
                Name = "Layer",
                NickName = "L",
                Description = "Model Layer"
            }),

            new ParamDefinition(new Param_Boolean
            {
                Name = "Model",
                NickName = "M",
                Description = "Defines if the input layer(s) is hidden in the model",
                Optional = true,
            }, relevance: ParamRelevance.Primary),

            new ParamDefinition(new Param_Boolean
            {
                Name = "New Detail",
                NickName = "D",
                Description = "Defines if the input layer(s) is hidden on new details",
                Optional = true,
            }, relevance: ParamRelevance.Primary),
        };

        /// <summary>
        /// Read by position in the same way as the inputs when results are written.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelLayer()
            {
                Name = "Layer",
                NickName = "L",
                Description = "Model Layer"
            }),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Model",
                NickName = "M",
                Description = "Defines if the input layer(s) is hidden in the model",
            }, relevance: ParamRelevance.Primary),

            new ParamDefinition(new Param_Boolean
            {
                Name = "New Detail",
                NickName = "D",
                Description = "Defines if the input layer(s) is hidden on new details",
            }, relevance: ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{9EE31BA5-81A6-4F94-B256-7383F66A33AB}");
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("VisibilityAttribute");

        public Component_HideModelLayer()
          : base("Hide Model Layer", "L-Hide",
            "Defines layer visibility for model viewports and new details.",
            ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ModelLayer layer;
            { int i = 0;
                // Without a layer the iteration stops and no outputs are set.
                if (!TryGetData<ModelLayer>(DA, inputs[i++].Param.Name, out layer))
                    return;
                // The optional flags come back as nullable booleans; an unsupplied flag stays null
                // and leaves that setting untouched.
                TryGetData(DA, inputs[i++].Param.Name, out bool? hidden_on_model);
                TryGetData(DA, inputs[i++].Param.Name, out bool? hidden_on_new_detail);
                // When only the Layer input is present, the layer passes through unchanged.
                if (Params.Input.Count > 1)
                {
                    var attributes = layer.ToAttributes();
                    if (hidden_on_model.HasValue)
                        attributes.HiddenOnModel = hidden_on_model;
                    if (hidden_on_new_detail.HasValue)
                        attributes.HiddenOnNewDetail = hidden_on_new_detail;

                    // If the attributes don't convert back to a ModelLayer, layer becomes null,
                    // and the null-conditional reads below keep the flag outputs from throwing.
                    layer = attributes.ToModelData() as ModelLayer;
                }
            }
            { int i = 0;
                TrySetData<ModelLayer>(DA, outputs[i++].Param.Name, () => layer);
                // The flag outputs report the resulting layer's values, so when no flag is
                // supplied they show what the layer already had.
                TrySetData<bool?>(DA, outputs[i++].Param.Name, () => layer?.HiddenOnModel);
                TrySetData<bool?>(DA, outputs[i++].Param.Name, () => layer?.HiddenOnNewDetail);
            }
        }
    }
}
