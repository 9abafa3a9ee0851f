/*
 * Resolves a model object's attributes against an optional chain of parent block instances, then
 * splits the result into separate outputs. SolveInstance reads the parent list and the object,
 * asks the object for its effective attributes given those parents, and converts the result back
 * to a ModelObject. Every output except Transform is filled from that one resolved object.
 * Transform is built separately by CompoundTransform from the parents' instance-reference
 * geometry. Inputs and outputs are reached by an incrementing index, so the order of the read and
 * write calls must match the order of the inputs and outputs arrays.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Grasshopper.Kernel.Types.Transforms;
using END = Grasshopper.Rhinoceros.ModelData;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ModelObjectEffectiveAttributes : ZuiComponent
    {
        #region Inputs / Outputs

        /// <summary>
        /// SolveInstance reads these by an incrementing index, so Parents must stay first and
        /// Object second, or each read picks up the other's parameter name.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_ModelObject
                {
                    Name = "Parents",
                    NickName = "P",
                    Description = "List of parent block instances",
                    Access = GH_ParamAccess.list,
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ModelObject
                {
                    Name = "Object",
                    NickName = "O",
                    Description = "Model Object",
                }
            ),
        };

        /// <summary>
        /// SolveInstance writes these outputs by an incrementing index, so each TrySetData call
        /// must stay in the same position as its definition here. Inserting or reordering an entry
        /// without moving the matching call sends values to the wrong output.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_Transform
                {
                    Name = "Transform",
                    NickName = "T",
                    Description = "Geometry transform",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ModelObject
                {
                    Name = "Object",
                    NickName = "O",
                    Description = "Model Object with effective attributes",
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition
            (
                new Param_Geometry
                {
                    Name = "Geometry",
                    NickName = "G",
                    Description = "Geometry",
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_String
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "Name",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ModelLayer
                {
                    Name = "Layer",
                    NickName = "L",
                    Description = "Layer",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ObjectVisibility
                {
                    Name = "Visibility",
                    NickName = "V",
                    Description = "Visibility",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ObjectDisplay
                {
                    Name = "Display",
                    NickName = "Ds",
                    Description = "Display Attributes",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ObjectDrafting
                {
                    Name = "Drafting",
                    NickName = "Dr",
                    Description = "Drafting Attributes",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ObjectSectionStyle
                {
                    Name = "Section",
                    NickName = "S",
                    Description = "Section Attributes",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ObjectRender
                {
                    Name = "Render",
                    NickName = "R",
                    Description = "Render Attributes",
                },
                ParamRelevance.Primary
            ),
        };

        #endregion

        #region ZuiComponent interface

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        /// <summary>
        /// Grasshopper identifies the component in saved definitions by this GUID, so it must not
        /// change or existing instances will no longer be recognised.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{934B28AB-EB73-41BD-978B-5ACAB7A9EAA4}");

        protected override Bitmap Icon => Properties.Resources.ModelObjectEffectiveAttributes_24x24;

        public Component_ModelObjectEffectiveAttributes()
            : base
            (
                "Effective Object Attributes",
                "Effective OA",
                "Compute the model object's effective attributes. " +
                "Attributes set to 'By Parent' or 'By Layer', for example, are evaluated to determine their true values.",
                ModuleOptions.ComponentsCategory,
                ModuleOptions.ObjectsSubcategory
            )
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;
            // Parameters are looked up by the name taken from the definition array. If reading the
            // parent list reports failure, the solve stops before any output is set.
            if (!TryGetDataList(DA, inputs[inputIndex++].Param.Name, out ModelObject[] parents))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelObject @object))
                return;

            // Resolution happens once here, and all outputs below except Transform read from this
            // single object, so they stay consistent with one another.
            ModelObject effectiveObject = @object.ToEffectiveAttributes(parents).ToModelData() as ModelObject;

            int outputIndex = 0;
            // Transform depends only on the parents, not on the object. Each output value is
            // handed over as a delegate rather than computed here.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => CompoundTransform(parents));
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.Geometry);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.Name);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.Layer);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.Visibility);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.Display);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.Drafting);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.SectionStyle);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => effectiveObject.Render);
        }

        #endregion

        /// <summary>
        /// Builds one GH_Transform whose compound list holds the model transform of each parent
        /// whose geometry is an instance reference, in parent order. Null parents and parents with
        /// other geometry add nothing. An empty list, or one with no instance references, therefore
        /// yields a transform with an empty compound list, while a null array yields null. For
        /// example, parents [instance A, curve object, instance B] give two entries: A's transform,
        /// then B's.
        /// </summary>
        private static GH_Transform CompoundTransform(ModelObject[] parents)
        {
            if (parents is null) return null;

            var rval = new GH_Transform();
            foreach (var parent in parents)
            {
                if ((parent?.Geometry) is GH_InstanceReference parentInstance)
                {
                    // Cached data is cleared after every change to the compound list, so nothing
                    // computed before this entry is carried forward.
                    rval.CompoundTransforms.Add(new Generic(parentInstance.ModelTransform));
                    rval.ClearCaches();
                }
            }
            return rval;
        }
    }
}
