/*
 * Creates a gem render material, or converts or edits an existing material into one. The inputs
 * are an optional material, a name and an integer gem type. SolveInstance first requires a
 * material or a name, then rebuilds the material from its attributes when a name or gem type is
 * given. Any non-gem render content is replaced by gem content seeded through MatchData. The gem
 * type is clamped to the GemType range and stored as the enum member's name in the "type" field.
 * The outputs read that field back and parse it to an integer. VariableParameterMaintenance
 * attaches named values to the Gem Type input so users can pick a gem by name.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.Render;
using System;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_GemMaterial : ZuiComponent
    {
        /// <summary>
        /// Values run from 0 to 6. The member names are written into the material's "type" field
        /// and parsed back, so renaming a member changes both the stored text and what can be read
        /// back.
        /// </summary>
        enum GemType : int
        {
            amber,
            amethyst,
            aquamarine,
            diamond,
            emerald,
            ruby,
            sapphire
        }

        /// <summary>
        /// Read by position in SolveInstance with a matching type per entry.
        /// </summary>
        static ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial
            {
                Name = "Material",
                NickName = "M",
                Description = "The Rhino model material",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name = "Name",
                NickName = "N",
                Description = "The name of the material",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Gem Type",
                NickName = "Gt",
                Description = $"Gem Type: \r\n" +
                $"{(int)GemType.amber:D}) Amber\r\n" +
                $"{(int)GemType.amethyst:D}) Amethyst\r\n" +
                $"{(int)GemType.aquamarine:D}) Aquamarine\r\n" +
                $"{(int)GemType.diamond:D}) Diamond\r\n" +
                $"{(int)GemType.emerald:D}) Emerald\r\n" +
                $"{(int)GemType.ruby:D}) Ruby\r\n" +
                $"{(int)GemType.sapphire}) Sapphire",
                Optional = true
            }, ParamRelevance.Primary)
        };

        static ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial
            {
                Name = "Material",
                NickName = "M",
                Description = "The Rhino model material"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name = "Name",
                NickName = "N",
                Description = "The name of the material"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Gem Type",
                NickName = "Gt",
                Description = $"Gem Type: \r\n" +
                $"{(int)GemType.amber:D}) Amber\r\n" +
                $"{(int)GemType.amethyst:D}) Amethyst\r\n" +
                $"{(int)GemType.aquamarine:D}) Aquamarine\r\n" +
                $"{(int)GemType.diamond:D}) Diamond\r\n" +
                $"{(int)GemType.emerald:D}) Emerald\r\n" +
                $"{(int)GemType.ruby:D}) Ruby\r\n" +
                $"{(int)GemType.sapphire}) Sapphire",
            }, ParamRelevance.Primary)
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{e0328b89-a91c-44fa-8fcb-9d1686837dd3}");

        protected override Bitmap Icon => Resources.RenderMaterial_Gem_24x24;

        public Component_GemMaterial() : base("Gem Material", "Gem Material", "Gem Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Clearing first keeps repeated maintenance calls from adding duplicate named values.
        /// Nothing happens when no Param_Integer input named "Gem Type" is present.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            var index = Params.IndexOfInputParam("Gem Type");
            if (index >= 0 && Params.Input[index] is Param_Integer parameter)
            {
                parameter.ClearNamedValues();
                parameter.AddNamedValue("Amber", (int)GemType.amber);
                parameter.AddNamedValue("Amethyst", (int)GemType.amethyst);
                parameter.AddNamedValue("Aquamarine", (int)GemType.aquamarine);
                parameter.AddNamedValue("Diamond", (int)GemType.diamond);
                parameter.AddNamedValue("Emerald", (int)GemType.emerald);
                parameter.AddNamedValue("Ruby", (int)GemType.ruby);
                parameter.AddNamedValue("Sapphire", (int)GemType.sapphire);
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderMaterial material)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string name)) return;
            // The result is ignored, so a missing gem type leaves gemType null without ending the
            // solve.
            TryGetData(DA, inputs[index++].Param.Name, out GemType? gemType);

            // A material or a name is enough to produce output. A gem type alone is not.
            var valid = material != null || name != null;
            // The checks run only when more than one input is shown.
            if (Params.Input.Count > 1)
            {
                // When valid is false, name is null, so IsNullOrEmpty holds and the component
                // warns and stops.
                if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
                    return;
                }
                else if (name != null && !Rhino.DocObjects.ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
                    return;
                }
            }

            // When AnyHasValue reports neither a name nor a gem type, the input material passes
            // through unchanged.
            if (AnyHasValue(name, gemType))
            {
                // Starts from the incoming material's attributes, or from empty ones when only a
                // name was given.
                var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();
                
                if (name != null) attributes.Name = name;

                // With no render content, a new gem material is created. Content of another type
                // is replaced by new gem content after MatchData copies what it can from the old
                // content. Existing gem content is kept as is.
                if (attributes.RenderMaterial == null) attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.GemMaterialType) as RenderMaterial;
                else if (attributes.RenderMaterial.TypeId != ContentUuids.GemMaterialType)
                {
                    var rc = RenderContentType.NewContentFromTypeId(ContentUuids.GemMaterialType) as RenderMaterial;
                    rc.MatchData(attributes.RenderMaterial);
                    attributes.RenderMaterial = rc;
                }
                
                // Out-of-range values are clamped to the ends of the enum. For example, 9 becomes
                // 6 and stores "sapphire", and -2 becomes 0 and stores "amber".
                if(gemType != null)
                    attributes.RenderMaterial?.Fields.Set("type", ((GemType)RhinoMath.Clamp((int)gemType, (int)GemType.amber, (int)GemType.sapphire)).ToString());

                // Builds the output material from the edited attributes.
                material = attributes.ToModelData() as ModelRenderMaterial;
            }

            if (material != null)
            {
                index = 0;
                // A null Material output is only possible when a single input is shown, because
                // otherwise the earlier check has already returned.
                TrySetData(DA, outputs[index++].Param.Name, () => !valid ? null : material);
                TrySetData(DA, outputs[index++].Param.Name, () => material?.Name);
                TrySetData(DA, outputs[index++].Param.Name, () =>
                {
                    // For example, "ruby" parses to 5. A missing or unparsable field yields a null
                    // Gem Type output instead of a number.
                    if(!Enum.TryParse(material.GetFieldValue<string>("type"), out GemType type))
                    {
                        return (int?)null;
                    }
                    return (int)type;
                });
            }
        }
    }
}
