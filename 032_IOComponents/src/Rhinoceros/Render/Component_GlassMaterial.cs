/*
 * Builds a Rhino glass render material, or changes an existing one, from an optional Material
 * input plus Name, Colour, Clarity and IOR inputs. It then reports the resulting values on
 * matching outputs. SolveInstance reads the inputs array and writes the outputs array by position
 * through an incrementing index, so each array's order must match the order of its TryGetData or
 * TrySetData calls. The method first checks how the material and name are combined. If properties
 * are given, it turns the material into editable attributes, makes sure its render content is the
 * glass type, writes the supplied fields and converts the attributes back to model data before the
 * outputs are set.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Render;

using Grasshopper.Rhinoceros.Render;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// The component's parameter layout comes entirely from the two static arrays that the Inputs
    /// and Outputs overrides return.
    /// </summary>
    public class Component_GlassMaterial : ZuiComponent
    {
        /// <summary>
        /// The order is Material, Name, Colour, Clarity, IOR, and SolveInstance reads them by index
        /// in that order, so reordering entries here changes which value each read receives.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelRenderMaterial()
                {
                    Name = "Material",
                    NickName = "M",
                    Description = "The Rhino model material",
                    Optional = true,
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The name of the material",
                    Optional = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Colour()
                {
                    Name = "Colour",
                    NickName = "C",
                    Description = "The colour of the material",
                    Optional = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "Clarity",
                    NickName = "C",
                    Description = "The clarity of the material\r\n[0.0..1.0]",
                    Optional = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "IOR",
                    NickName = "IOR",
                    Description = "Index of Refraction",
                    Optional = true,
                },
                ParamRelevance.Primary
            )
        };

        /// <summary>
        /// Mirrors the input order so each output reports the property its matching input sets;
        /// SolveInstance writes them by index in this sequence.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelRenderMaterial()
                {
                    Name = "Material",
                    NickName = "M",
                    Description = "The Rhino model material",
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The name of the material",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Colour()
                {
                    Name = "Colour",
                    NickName = "C",
                    Description = "The colour of the material",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "Clarity",
                    NickName = "C",
                    Description = "The clarity of the material\r\n[0.0..1.0]",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "IOR",
                    NickName = "IOR",
                    Description = "Index of Refraction",
                },
                ParamRelevance.Primary
            ),
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{d702665d-e5ef-4eb0-bae2-5ae97e437cf0}");

        protected override Bitmap Icon => Properties.Resources.RenderMaterial_Glass_24x24;

        public Component_GlassMaterial() : base("Glass Material", "Glass Material", "Glass Material", ModuleOptions.ComponentsCategory,  ModuleOptions.MaterialsSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var index = 0;
            ModelRenderMaterial renderMaterial;
            // A false result for Material or Name ends the solve with no outputs. Colour, Clarity
            // and IOR are read without that check and stay null when absent.
            if (!TryGetData(DA, inputs[index++].Param.Name, out renderMaterial))
                return;

            string materialName;
            if (!TryGetData(DA, inputs[index++].Param.Name, out materialName))
                return;

            Color? color;
            TryGetData(DA, inputs[index++].Param.Name, out color);

            double? clarity;
            TryGetData(DA, inputs[index++].Param.Name, out clarity);

            double? ior;
            TryGetData(DA, inputs[index++].Param.Name, out ior);


            // A material reference and a string reference can only compare equal when both are
            // null, so valid is false only when neither Material nor Name was supplied. It later
            // decides whether the Material output carries the material or null.
            bool valid = (object)renderMaterial != (object)materialName;
            // These checks run only when the component has more than one input parameter.
            if (Params.Input.Count > 1)
            {
                // When valid is false, materialName is null, so IsNullOrEmpty holds. The warning
                // therefore fires whenever neither Material nor Name was supplied, and it stops
                // before any material is built.
                if (!valid && (string.IsNullOrEmpty(materialName) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
                    return;
                }

                // A name is validated only when one was given; a null name leaves the existing
                // material's name unchanged further down.
                if (materialName != null && !ModelComponent.IsValidComponentName(materialName))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{materialName}' is not a valid material name.");
                    return;
                }
            }


            // Rebuilds the material as AnyHasValue decides from the name and property inputs;
            // otherwise renderMaterial goes to the outputs exactly as it was read.
            if (AnyHasValue(materialName, color, clarity, ior))
            {
                // Starts from the existing material's attributes, or from fresh attributes when no
                // Material was given, which is how a lone Name creates a new material.
                var attributes = renderMaterial?.ToAttributes() ?? new ModelRenderMaterial.Attributes();
                if (materialName != null)
                    attributes.Name = materialName;

                // Guarantees the content is the glass type before glass fields are written: either
                // fresh glass content is created, or non-glass content is replaced below.
                if (attributes.RenderMaterial == null)
                {
                    // This has to be a RenderMaterial. This type check is just for the compiler.
                    attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.GlassMaterialType) as RenderMaterial;
                }
                else if (attributes.RenderMaterial.TypeId != ContentUuids.GlassMaterialType)
                {
                    // This has to be a RenderMaterial. This type check is just for the compiler.
                    var gNewMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.GlassMaterialType) as RenderMaterial;
                    // Carries the old content's data over to the new glass content before the old
                    // content is swapped out.
                    gNewMaterial.MatchData(attributes.RenderMaterial);
                    attributes.RenderMaterial = gNewMaterial;
                }

                if (color.HasValue)
                    attributes.RenderMaterial?.Fields.Set("color", new Color4f(color.Value));
                // Clarity is clamped to 0..1; for example, 1.4 is stored as 1.0 and -0.2 as 0.0.
                if (clarity.HasValue)
                    attributes.RenderMaterial?.Fields.Set("clarity-amount", RhinoMath.Clamp(clarity.Value, 0.0, 1.0));
                // IOR is clamped to 0..100; for example, 1.52 stays 1.52 and 150 is stored as 100.
                if (ior.HasValue)
                    attributes.RenderMaterial?.Fields.Set("ior", RhinoMath.Clamp(ior.Value, 0.0, 100.0));

                // The as-cast yields null if the converted data isn't a ModelRenderMaterial, and a
                // null here skips every output below.
                renderMaterial = attributes.ToModelData() as ModelRenderMaterial;
            }


            if (renderMaterial != null)
            {
                var outdex = 0;
                // The values are passed as lambdas. The Material output is null when valid is
                // false, while the other outputs still report the material's values.
                TrySetData(DA, outputs[outdex++].Param.Name, () => valid ? renderMaterial : null);
                TrySetData(DA, outputs[outdex++].Param.Name, () => renderMaterial?.Name);
                // The '?.' passes a missing colour field through as null instead of converting it.
                TrySetData(DA, outputs[outdex++].Param.Name, () => renderMaterial.GetFieldValue<Color4f>("color")?.AsSystemColor());
                TrySetData(DA, outputs[outdex++].Param.Name, () => renderMaterial.GetFieldValue<double>("clarity-amount"));
                TrySetData(DA, outputs[outdex++].Param.Name, () => renderMaterial.GetFieldValue<double>("ior"));
            }
        }
    }
}
