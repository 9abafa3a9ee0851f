/*
 * Builds or edits a Rhino plastic render material from optional inputs and reports the material's
 * fields back as outputs. The static input and output tables define the parameters, and
 * SolveInstance reads and writes them strictly by table position. A supplied material, or a new
 * plastic material when there is none, is copied into an attributes object. Each provided value is
 * clamped and written into a named render-material field, then turned back into a model material.
 * The outputs read the same field names back from the result.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino.DocObjects;
using Rhino.Render;
using System;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_PlasticMaterial : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position, not by name, so the entries must stay in this
        /// order: material, name, colour, reflectivity, transparency, clarity, bump texture, bump
        /// scale. Every input is optional, so a solve can start from nothing, a bare name, or an
        /// existing material.
        /// </summary>
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_ModelRenderMaterial
            {
                Name = @"Material", NickName = @"M",
                Description = @"The Rhino model material",
                Optional = true
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_String
            {
                Name = @"Name", NickName = @"N",
                Description = @"The name of the material",
                Optional = true
            }),

            new ParamDefinition(new Param_Colour
            {
                Name = @"Colour", NickName = @"C",
                Description = @"The colour of the material",
                Optional = true
            }),

            new ParamDefinition(new Param_Number
            {
                Name = @"Reflectivity", NickName = @"R",
                Description = @"The reflectivity of the material" + "\r\n" +
                    "[0.0..1.0]", Optional = true
            }),

            new ParamDefinition(new Param_Number
            {
                Name = @"Transparency", NickName = @"T",
                Description = @"The transparency of the material" + "\r\n" +
                    "[0.0..1.0]", Optional = true
            }),

            new ParamDefinition(new Param_Number
            {
                Name = @"Clarity", NickName = @"C",
                Description = @"The clarity of the material" + "\r\n" +
                    "[0.0..1.0]", Optional = true
            }),

            new ParamDefinition(new Param_Integer
            {
                Name = @"Bump Texture", NickName = @"Bt",
                Description = @"Bump Texture: " + "\r\n" +
                    $"{BumpTextureType.None:D}) None" + "\r\n" +
                    $"{BumpTextureType.Hatch:D}) Hatch" + "\r\n" +
                    $"{BumpTextureType.Crosshatch:D}) Cross-Hatch" + "\r\n" +
                    $"{BumpTextureType.Dot:D}) Dots" + "\r\n" +
                    $"{BumpTextureType.Grit:D}) Grit" + "\r\n" +
                    $"{BumpTextureType.Leather:D}) Leather" + "\r\n" +
                    $"{BumpTextureType.Speckle:D}) Speckle",
                Optional = true
            }),

            new ParamDefinition(new Param_Integer
            {
                Name = @"Bump Scale", NickName = @"Bs",
                Description = @"Bump Scale: " + "\r\n" +
                    $"{BumpTextureSize.XXXS:D}) XXXS" + "\r\n" +
                    $"{BumpTextureSize.XXS:D}) XXS" + "\r\n" +
                    $"{BumpTextureSize.XS:D}) XS" + "\r\n" +
                    $"{BumpTextureSize.Small:D}) Small" + "\r\n" +
                    $"{BumpTextureSize.Medium:D}) Medium" + "\r\n" +
                    $"{BumpTextureSize.Large:D}) Large" + "\r\n" +
                    $"{BumpTextureSize.XL:D}) XL" + "\r\n" +
                    $"{BumpTextureSize.XXL:D}) XXL" + "\r\n" +
                    $"{BumpTextureSize.XXXL:D}) XXXL" + "\r\n" +
                    $"{BumpTextureSize.XXXXL:D}) XXXXL",
                Optional = true
            })
        };

        /// <summary>
        /// These mirror the inputs one for one, and SolveInstance fills them by position in the
        /// same order, so any reordering must be made in both tables and in both read and write
        /// sequences.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelRenderMaterial
            {
                Name = @"Material", NickName = @"M",
                Description = @"The Rhino model material"
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_String
            {
                Name = @"Name", NickName = @"N",
                Description = @"The name of the material"
            }),

            new ParamDefinition(new Param_Colour
            {
                Name = @"Colour", NickName = @"C",
                Description = @"The colour of the material"
            }),

            new ParamDefinition(new Param_Number
            {
                Name = @"Reflectivity", NickName = @"R",
                Description = @"The reflectivity of the material" + "\r\n" +
                    "[0.0..1.0]"
            }),

            new ParamDefinition(new Param_Number
            {
                Name = @"Transparency", NickName = @"T",
                Description = @"The transparency of the material" + "\r\n" +
                    "[0.0..1.0]"
            }),

            new ParamDefinition(new Param_Number
            {
                Name = @"Clarity", NickName = @"C",
                Description = @"The clarity of the material" + "\r\n" +
                    "[0.0..1.0]"
            }),

            new ParamDefinition(new Param_Integer
            {
                Name = @"Bump Texture", NickName = @"Bt",
                Description = @"Bump Texture: " + "\r\n" +
                    $"{BumpTextureType.None:D}) None" + "\r\n" +
                    $"{BumpTextureType.Hatch:D}) Hatch" + "\r\n" +
                    $"{BumpTextureType.Crosshatch:D}) Cross-Hatch" + "\r\n" +
                    $"{BumpTextureType.Dot:D}) Dots" + "\r\n" +
                    $"{BumpTextureType.Grit:D}) Grit" + "\r\n" +
                    $"{BumpTextureType.Leather:D}) Leather" + "\r\n" +
                    $"{BumpTextureType.Speckle:D}) Speckle"
            }),

            new ParamDefinition(new Param_Integer
            {
                Name = @"Bump Scale", NickName = @"Bs",
                Description = @"Bump Scale: " + "\r\n" +
                    $"{BumpTextureSize.XXXS:D}) XXXS" + "\r\n" +
                    $"{BumpTextureSize.XXS:D}) XXS" + "\r\n" +
                    $"{BumpTextureSize.XS:D}) XS" + "\r\n" +
                    $"{BumpTextureSize.Small:D}) Small" + "\r\n" +
                    $"{BumpTextureSize.Medium:D}) Medium" + "\r\n" +
                    $"{BumpTextureSize.Large:D}) Large" + "\r\n" +
                    $"{BumpTextureSize.XL:D}) XL" + "\r\n" +
                    $"{BumpTextureSize.XXL:D}) XXL" + "\r\n" +
                    $"{BumpTextureSize.XXXL:D}) XXXL" + "\r\n" +
                    $"{BumpTextureSize.XXXXL:D}) XXXXL"
            })
        };

        /// <summary>
        /// Shows the component in the secondary, obscure group of its subcategory.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        /// <summary>
        /// Grasshopper uses this GUID to identify the component in saved definitions, so it must
        /// not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{0a1233c1-fc67-4d95-a35e-0405ac70ab16}");

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.RenderMaterial_Plastic_24x24;
            }
        }

        public Component_PlasticMaterial() : base("Plastic Material", "Plastic Material", "Plastic Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Reads all eight inputs, checks that there is either a material to edit or a name for a
        /// new one, and applies only the values that arrived. It then publishes the resulting
        /// material and its stored field values.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;
            // A failed read of the Material or Name input ends the solve at once, with no outputs
            // set.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Grasshopper.Rhinoceros.Render.ModelRenderMaterial material)) { return; }
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string name)) { return; }
            // The remaining reads ignore the result, so an absent value simply stays null and its
            // field is left as it is.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Color? colour);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? reflectivity);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? transparency);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? clarity);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out BumpTextureType? bumpTexture);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out BumpTextureSize? bumpScale);

            // True when there is either a material to modify or a name for a new one.
            var valid = material != null || name != null;
            if (Params.Input.Count > 1)
            {
                // When neither a material nor a name arrived, name is null and the empty-name test
                // holds, so the solve stops here with the warning.
                if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
                    return;
                }

                // A new or renamed material is rejected when Rhino does not accept the name for a
                // model component.
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
                    return;
                }
            }

            // The material itself is not part of this test. A material given alone skips the
            // editing block and goes straight to the outputs unchanged.
            if (AnyHasValue(name, colour, reflectivity, transparency, clarity, bumpTexture, bumpScale))
            {
                // Starts from the incoming material's attributes when there is one, or from empty
                // attributes for a brand-new material.
                var attributes = material?.ToAttributes() ?? new Grasshopper.Rhinoceros.Render.ModelRenderMaterial.Attributes();

                if (name != null)
                {
                    attributes.Name = name;
                }

                // A new material gets a fresh plastic render material. An existing one must
                // already be plastic, because the field names below belong to that type. Any other
                // type ends the solve with an error.
                if (attributes.RenderMaterial == null)
                {
                    attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PlasticMaterialType) as RenderMaterial;
                }
                else if (attributes.RenderMaterial.TypeId != ContentUuids.PlasticMaterialType)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Input material is not a valid plastic material type");
                    return;
                }

                if (colour != null) attributes.RenderMaterial?.Fields?.Set("color", new Rhino.Display.Color4f(colour.Value));
                // The fractional fields are clamped to [0, 1], so a reflectivity of 1.4 is stored
                // as 1.0 and -0.2 as 0.0.
                if (reflectivity != null) attributes.RenderMaterial?.Fields?.Set("reflectivity", Rhino.RhinoMath.Clamp(reflectivity.Value, 0, 1));
                if (transparency != null) attributes.RenderMaterial?.Fields?.Set("transparency", Rhino.RhinoMath.Clamp(transparency.Value, 0, 1));
                // The Clarity input is stored in the "clarity-amount" field, and output 5 reads it
                // back from that same field.
                if (clarity != null) attributes.RenderMaterial?.Fields?.Set("clarity-amount", Rhino.RhinoMath.Clamp(clarity.Value, 0, 1));
                // The integer is clamped to 0..6 and stored as the enum member's name, not its
                // number. An input of 9 is stored as the name of the member numbered 6, and -3 as
                // that of member 0.
                if (bumpTexture != null) attributes.RenderMaterial?.Fields?.Set("bump-type", ((BumpTextureType)Rhino.RhinoMath.Clamp((int)bumpTexture.Value, 0, 6)).ToString());
                // Unlike the bump type, the scale is stored as a clamped number in 0..9, so 12
                // becomes 9.
                if (bumpScale != null) attributes.RenderMaterial?.Fields?.Set("bump-scale", Rhino.RhinoMath.Clamp((int)bumpScale.Value, 0, 9));

                // If the rebuilt data is not a ModelRenderMaterial, material becomes null and
                // nothing is output.
                material = attributes.ToModelData() as Grasshopper.Rhinoceros.Render.ModelRenderMaterial;
            }

            // The material reaching this point is either the untouched input or the rebuilt copy
            // with the edits applied.
            if (material != null)
            {
                int outputIndex = 0;
                // The Material output is withheld when neither material nor name was given, which
                // can only pass the checks above when there is at most one input parameter. The
                // field outputs below are still filled.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => valid ? material : null);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => material.Name);
                // The colour is read back from the same field it was written to and converted back
                // to a System.Drawing colour. It may be null if the field yields no value.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => material.GetFieldValue<Rhino.Display.Color4f>("color")?.AsSystemColor());
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => material.GetFieldValue<double>("reflectivity"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => material.GetFieldValue<double>("transparency"));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => material.GetFieldValue<double>("clarity-amount"));
                // The stored name is parsed back into the enum and output as its number, so a
                // value stored from input 9 reads back as 6. A value that does not parse gives
                // null instead of a number.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => Enum.TryParse(material.GetFieldValue<string>("bump-type"), out BumpTextureType t) ? (int)t : (int?)null);
                // The bump scale was stored as an integer, so it is read back directly as the
                // clamped value.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => material.GetFieldValue<int>("bump-scale"));
            }
        }
    }
}
