/*
 * Builds or edits a Rhino basic render material from up to eighteen optional inputs and reports
 * that material's properties back on matching outputs. SolveInstance reads every input, checks
 * that either a Material or a Name was given, and copies each supplied value into the material's
 * render fields or texture child slots. Fields are applied to a copy made from the input
 * material's attributes, or from empty attributes when no material is given. Inputs and outputs
 * are picked out by their position in two parallel static arrays, so the array order and the index
 * or counter used in SolveInstance must stay in step.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper.Kernel.Parameters;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Grasshopper component whose parameter lists come from the Inputs and Outputs overrides
    /// rather than from registration methods. Each input is optional, and a missing value leaves
    /// the matching material property unchanged.
    /// </summary>
    public class Component_CustomMaterial : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by fixed index, from inputs[0] for Material to inputs[17] for
        /// Alpha. Inserting or reordering an entry shifts every later index and feeds values into
        /// the wrong material fields. Number inputs whose description gives [0.0..1.0] are clamped
        /// to that range before being stored.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Colour", NickName = "C", Description = "The diffuse color texture slot", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Reflectivity", NickName = "R", Description = "The reflectivity of the material\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Reflectivity Colour", NickName = "Rc", Description = "The reflectivity colour of the material", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "Gloss Finish", NickName = "Gf", Description = "The gloss finish of the material\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Gloss Colour", NickName = "Gc", Description = "The gloss colour of the material", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Transparency", NickName = "T", Description = "The transparency texture slot", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Transparency Colour", NickName = "Tc", Description = "The transparency colour of the material", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "IOR", NickName = "IOR", Description = "Index of Refraction", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Bump/Normal", NickName = "B", Description = "The bump or normal texture slot", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Environment", NickName = "E", Description = "The environment texture slot", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "Polish", NickName = "P", Description = "Reflection polish\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "Clarity", NickName = "C", Description = "Transparency clarity\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean() { Name = "Self Illuminate", NickName = "I", Description = "Self illuminate", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Colour() { Name = "Emission Colour", NickName = "Ec", Description = "The emission colour of the material", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean() { Name = "Fresnel", NickName = "F", Description = "Fresnel reflectivity", Optional = true }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean() { Name = "Alpha", NickName = "A", Description = "Alpha transparency", Optional = true }, ParamRelevance.Secondary),
        };

        /// <summary>
        /// Mirrors the input list entry for entry. SolveInstance fills these with a running counter
        /// rather than explicit indices, so the order of the TrySetData calls must match this array
        /// exactly.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Colour", NickName = "C", Description = "The diffuse color texture slot" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number() { Name = "Reflectivity", NickName = "R", Description = "The reflectivity of the material\r\n[0.0..1.0]" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Reflectivity Colour", NickName = "Rc", Description = "The reflectivity colour of the material" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "Gloss Finish", NickName = "Gf", Description = "The gloss finish of the material\r\n[0.0..1.0]" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Gloss Colour", NickName = "Gc", Description = "The gloss colour of the material" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Transparency", NickName = "T", Description = "The transparency texture slot" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Transparency Colour", NickName = "Tc", Description = "The transparency colour of the material" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "IOR", NickName = "IOR" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Bump/Normal", NickName = "B", Description = "The bump or normal texture slot" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelTextureSlot() { Name = "Environment", NickName = "E", Description = "The environment texture slot" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "Polish", NickName = "P", Description = "Reflection polish\r\n[0.0..1.0]" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Number() { Name = "Clarity", NickName = "C", Description = "Transparency clarity\r\n[0.0..1.0]" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean() { Name = "Self Illuminate", NickName = "I", Description = "Self illuminate" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Colour() { Name = "Emission Colour", NickName = "Ec", Description = "The emission colour of the material" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean() { Name = "Fresnel", NickName = "F", Description = "Fresnel reflectivity" }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean() { Name = "Alpha", NickName = "A", Description = "Alpha transparency" }, ParamRelevance.Secondary),
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        /// <summary>
        /// Grasshopper uses this fixed identifier to find the component again in saved definitions,
        /// so it must not change once files reference it.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{d58f1f1c-ceb9-4f56-9240-a76eebb0cd40}");

        protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderMaterial_Custom_24x24;

        /// <summary>
        /// Name, nickname and description are all "Custom Material"; category and subcategory come
        /// from ModuleOptions.
        /// </summary>
        public Component_CustomMaterial()
        : base("Custom Material", "Custom Material", "Custom Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Reads all inputs, validates the Material/Name pair, builds a modified basic material
        /// when any editing input has a value, then writes every output from the resulting
        /// material.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Only the Material and Name reads can end the solve early. The other sixteen reads
            // ignore the result, and each later step treats a null value as "do not touch this
            // property".
            if (!TryGetData(DA, inputs[0].Param.Name, out ModelRenderMaterial material)) return;
            if (!TryGetData(DA, inputs[1].Param.Name, out string name)) return;

            TryGetData(DA, inputs[2].Param.Name, out Grasshopper.Rhinoceros.Render.ModelTextureSlot color);
            TryGetData(DA, inputs[3].Param.Name, out double? reflectivity);
            TryGetData(DA, inputs[4].Param.Name, out System.Drawing.Color? reflectivityColour);
            TryGetData(DA, inputs[5].Param.Name, out double? gloss);
            TryGetData(DA, inputs[6].Param.Name, out System.Drawing.Color? glossColour);
            TryGetData(DA, inputs[7].Param.Name, out Grasshopper.Rhinoceros.Render.ModelTextureSlot transparency);
            TryGetData(DA, inputs[8].Param.Name, out System.Drawing.Color? transparencyColour);
            TryGetData(DA, inputs[9].Param.Name, out double? ior);
            TryGetData(DA, inputs[10].Param.Name, out Grasshopper.Rhinoceros.Render.ModelTextureSlot bump);
            TryGetData(DA, inputs[11].Param.Name, out Grasshopper.Rhinoceros.Render.ModelTextureSlot environment);
            TryGetData(DA, inputs[12].Param.Name, out double? polish);
            TryGetData(DA, inputs[13].Param.Name, out double? clarity);
            TryGetData(DA, inputs[14].Param.Name, out bool? selfIlluminate);
            TryGetData(DA, inputs[15].Param.Name, out System.Drawing.Color? emission);
            TryGetData(DA, inputs[16].Param.Name, out bool? fresnel);
            TryGetData(DA, inputs[17].Param.Name, out bool? alpha);

            // A ModelRenderMaterial and a string can be the same reference only when both are
            // null. So valid is false only when neither Material nor Name was given; for example,
            // Material empty and Name "Glass" gives true.
            bool valid = !ReferenceEquals(material, name);
            // Validation runs only when the component has more than one input parameter.
            if (Params.Input.Count > 1)
            {
                if (!valid)
                {
                    // With neither material nor name, warn only if some input holds data; when
                    // every input is empty the component stays silent and simply produces
                    // nothing.
                    if (Params.Input.Sum(x => x.VolatileDataCount) > 0)
                    {
                        // The return stops before any output is set, so the outputs stay empty for
                        // this iteration.
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                            $"Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
                        return;
                    }
                }
                // A null name is allowed here because an incoming material may keep its own name;
                // only a supplied name is checked against Rhino's component-name rules.
                if (name is not null && !Rhino.DocObjects.ModelComponent.IsValidComponentName(name))
                {
                    // An invalid name ends the solve before any material is built or output
                    // written.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
                        $"'{name}' is not a valid material name.");
                    return;
                }
            }

            // The Material input is not in this list, so a material with no other inputs skips the
            // rebuild and is passed on to the outputs as it came in.
            if (AnyHasValue(name, color, gloss, glossColour, reflectivity, reflectivityColour, transparency,
                transparencyColour, ior, bump, environment, polish, clarity, selfIlluminate, emission,
                fresnel, alpha))
            {
                // With no input material the attributes start empty and take their name, if any,
                // from the Name input on the next line.
                var attributes = material?.ToAttributes() ?? new();
                if (name is not null)
                    attributes.Name = name;
                // The field and slot names used below ("diffuse", "shine", "bitmap-texture" and
                // the rest) are applied to a basic material. A missing render material gets a
                // fresh basic one, and any other material type is replaced below.
                if (attributes.RenderMaterial is null)
                {
                    attributes.RenderMaterial = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BasicMaterialType) as Rhino.Render.RenderMaterial;
                }
                else if (attributes.RenderMaterial.TypeId != Rhino.Render.ContentUuids.BasicMaterialType)
                {
                    // MatchData copies what it can from the existing material of another type into
                    // the new basic material, which then takes its place in the attributes.
                    var basicMat = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BasicMaterialType) as Rhino.Render.RenderMaterial;
                    basicMat.MatchData(attributes.RenderMaterial);
                    attributes.RenderMaterial = basicMat;
                }
                if (color is not null)
                {
                    // A colour takes priority over a number. A number only becomes a grey: 0.5
                    // gives Color4f(0.5, 0.5, 0.5, 1), which is stored as the diffuse colour.
                    if (color.Color is not null)
                        attributes.RenderMaterial?.Fields.Set("diffuse", color.Color.Value);
                    else if (color.Number is not null)
                        attributes.RenderMaterial?.Fields.Set("diffuse", new Rhino.Display.Color4f((float)color.Number.Value, (float)color.Number.Value, (float)color.Number.Value, 1));
                    // The texture, its on/off state and its amount are set independently, so a
                    // slot input can change only the amount of a texture already attached.
                    if (color.Texture is not null)
                        attributes.RenderMaterial?.SetChild(color.Texture.ToRenderTexture(null), "bitmap-texture");
                    if (color.Enabled is not null)
                        attributes.RenderMaterial?.SetChildSlotOn("bitmap-texture", (bool)color.Enabled, Rhino.Render.RenderContent.ChangeContexts.Program);
                    // The amount is clamped to 0..1 and scaled to a percentage. For example, 0.35
                    // is stored as 35 and 1.7 is clamped to 1, giving 100.
                    if (color.Amount is not null)
                        attributes.RenderMaterial?.SetChildSlotAmount("bitmap-texture", Rhino.RhinoMath.Clamp((double)color.Amount, 0, 1) * 100.0, Rhino.Render.RenderContent.ChangeContexts.Program);
                }

                // The Gloss Finish input is written to the "shine" field, clamped to 0..1.
                if (gloss is not null)
                    attributes.RenderMaterial?.Fields.Set("shine", Rhino.RhinoMath.Clamp((double)gloss, 0, 1));

                if (glossColour is not null)
                    attributes.RenderMaterial?.Fields.Set("specular", glossColour.Value);

                // Clamped to 0..1, so 1.4 is stored as 1 and -0.2 as 0.
                if (reflectivity is not null)
                    attributes.RenderMaterial?.Fields.Set("reflectivity", Rhino.RhinoMath.Clamp((double)reflectivity, 0, 1));

                if (reflectivityColour is not null)
                    attributes.RenderMaterial?.Fields.Set("reflectivity-color", reflectivityColour.Value);

                if (transparency is not null)
                {
                    // Here a number takes priority over a colour, the reverse of the diffuse slot
                    // above. A colour is reduced to its brightness, so mid grey gives about 0.5.
                    if (transparency.Number is not null)
                        attributes.RenderMaterial?.Fields.Set("transparency", Rhino.RhinoMath.Clamp(transparency.Number.Value, 0, 1));
                    else if (transparency.Color is not null)
                        attributes.RenderMaterial?.Fields.Set("transparency", transparency.Color.Value.AsSystemColor().GetBrightness());
                    if (transparency.Texture is not null)
                        attributes.RenderMaterial?.SetChild(transparency.Texture.ToRenderTexture(null), "transparency-texture");
                    if (transparency.Enabled is not null)
                        attributes.RenderMaterial?.SetChildSlotOn("transparency-texture", transparency.Enabled.Value, Rhino.Render.RenderContent.ChangeContexts.Program);
                    // Same 0..1 clamp and ×100 scaling as the diffuse slot amount, for example 0.8
                    // becomes 80.
                    if (transparency.Amount is not null)
                        attributes.RenderMaterial?.SetChildSlotAmount("transparency-texture", Rhino.RhinoMath.Clamp((double)transparency.Amount, 0, 1) * 100.0, Rhino.Render.RenderContent.ChangeContexts.Program);
                }

                if (transparencyColour is not null)
                    attributes.RenderMaterial?.Fields.Set("transparency-color", transparencyColour.Value);

                // IOR uses a wider range than the other numbers: it is clamped to 0..100, so 1.52
                // is stored unchanged and 250 becomes 100.
                if (ior is not null)
                    attributes.RenderMaterial?.Fields.Set("ior", Rhino.RhinoMath.Clamp((double)ior, 0, 100));

                // Bump and environment slots hand their texture, enabled and amount handling to
                // ApplyToChildSlot, with no value field of their own, instead of setting fields
                // here.
                if (bump is not null)
                    bump.ApplyToChildSlot(attributes.RenderMaterial, "bump-texture", SlotType.None);

                if (environment is not null)
                    environment.ApplyToChildSlot(attributes.RenderMaterial, "environment-texture", SlotType.None);

                // Polish and Clarity share the 0..1 clamp; the two values go to "polish-amount"
                // and "clarity-amount".
                if (polish is not null)
                    attributes.RenderMaterial?.Fields.Set("polish-amount", Rhino.RhinoMath.Clamp((double)polish, 0, 1));

                if (clarity is not null)
                    attributes.RenderMaterial?.Fields.Set("clarity-amount", Rhino.RhinoMath.Clamp((double)clarity, 0, 1));

                // Self Illuminate is stored in the "disable-lighting" field, so true turns off
                // lighting for the material.
                if (selfIlluminate is not null)
                    attributes.RenderMaterial?.Fields.Set("disable-lighting", selfIlluminate.Value);

                if (emission is not null)
                    attributes.RenderMaterial?.Fields.Set("emission", emission.Value);

                // The two booleans are stored as given, with no conversion. Fresnel goes to
                // "fresnel-enabled" and Alpha to "alpha-transparency".
                if (fresnel is not null)
                    attributes.RenderMaterial?.Fields.Set("fresnel-enabled", fresnel.Value);

                if (alpha is not null)
                    attributes.RenderMaterial?.Fields.Set("alpha-transparency", alpha.Value);

                // The edited attributes are turned back into model data. If the result is not a
                // ModelRenderMaterial, material becomes null and no output is written below.
                material = attributes.ToModelData() as ModelRenderMaterial;
            }

            // Outputs are written both for a rebuilt material and for an input material passed
            // through unchanged, so they always show the values as they now stand.
            if (material is not null)
            {
                // The counter walks the outputs array in step with the calls below; each o++ moves
                // to the next output.
                int o = 0;
                // The Material output is null when neither Material nor Name was given, even if a
                // material was built from the other inputs; the property outputs are still filled.
                TrySetData(DA, outputs[o++].Param.Name, () => valid ? material : null);
                TrySetData(DA, outputs[o++].Param.Name, () => material.Name);
                // The Colour output collects the "bitmap-texture" child slot together with the
                // "diffuse" field into one texture-slot value, the reverse of how the Colour input
                // was split above.
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetTextureSlot("bitmap-texture", "diffuse"));
                // Each value is passed as a lambda, so it is only read from the material inside
                // TrySetData.
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<double>("reflectivity"));
                // Colour fields are read as Color4f and converted to System.Drawing.Color. The ?.
                // leaves the output null when the field has no value.
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<Rhino.Display.Color4f>("reflectivity-color")?.AsSystemColor());
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<double>("shine"));
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<Rhino.Display.Color4f>("specular")?.AsSystemColor());
                // Transparency combines the texture slot with both the colour and the number
                // field, matching the two ways the Transparency input could set it.
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetTextureSlot("transparency-texture", "transparency-color", "transparency"));
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<Rhino.Display.Color4f>("transparency-color")?.AsSystemColor());
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<double>("ior"));
                // Bump and Environment report only their texture slots, matching the
                // ApplyToChildSlot calls that set them with no value field.
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetTextureSlot("bump-texture"));
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetTextureSlot("environment-texture"));
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<double>("polish-amount"));
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<double>("clarity-amount"));
                // The Self Illuminate output reads "disable-lighting", the field its input was
                // written to.
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<bool>("disable-lighting"));
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<Rhino.Display.Color4f>("emission")?.AsSystemColor());
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<bool>("fresnel-enabled"));
                // Alpha is the last entry of the outputs array, so any output added later must be
                // appended both there and here.
                TrySetData(DA, outputs[o++].Param.Name, () => material.GetFieldValue<bool>("alpha-transparency"));
            }
        }
    }
}
