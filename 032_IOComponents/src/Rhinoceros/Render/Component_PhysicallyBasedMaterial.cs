/*
 * Defines a Grasshopper component that creates or edits a physically based render material from an
 * optional existing material, an optional name and a set of texture-slot inputs, then reports the
 * name and every slot back as outputs. SolveInstance reads the inputs in array order and checks
 * that there is a material or a valid name. If a name or any slot was supplied, it turns the
 * material into editable attributes, makes sure the render material is of the PBR type, writes
 * each supplied slot and turns the attributes back into a model material. Most slots go through
 * SetTextureSlot, which writes the slot's number or colour field, its child texture, its on/off
 * state and its amount. The unit-scaled slots and the slots that have only a texture are written
 * inline. The static input and output arrays are shared by every instance, and their order must
 * match the order in which SolveInstance reads and writes them.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Render;
using Rhino.Render.Fields;
using Grasshopper.Rhinoceros.Render;
using Color = System.Drawing.Color;
using Param_ModelRenderMaterial = Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderMaterial;
using ModelRenderContent = Grasshopper.Rhinoceros.Render.ModelRenderContent;
using ModelRenderMaterial = Grasshopper.Rhinoceros.Render.ModelRenderMaterial;
using Param_ModelTextureSlot = Grasshopper.Rhinoceros.Render.Params.Param_ModelTextureSlot;
using Param_String = Grasshopper.Kernel.Parameters.Param_String;
using ModelContentName = Grasshopper.Rhinoceros.ModelContentName;
using ModelTextureSlot = Grasshopper.Rhinoceros.Render.ModelTextureSlot;
using Types = Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_PhysicallyBasedMaterial : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        /// <summary>
        /// Grasshopper uses this identifier to recognise the component type in saved definitions,
        /// so it must stay the same across builds for those definitions to keep loading this
        /// component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{12ef104e-4cfe-40ef-be07-d7a006a82d88}");

        /// <summary>
        /// Input definitions, shared by all instances. SolveInstance looks each one up by position
        /// through a running index, so inserting, removing or reordering an entry here shifts every
        /// later read unless SolveInstance is changed to match. The ranges written into the
        /// descriptions are only help text; the actual clamping happens in SetTextureSlot and in
        /// the inline code.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_ModelRenderMaterial { Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true }, ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the material", Optional = true }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Base Colour", NickName = "Bc", Description = "The base colour of the material", Optional = true }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Metallic", NickName = "M", Description = "The amount of metallic finish of the material\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Roughness", NickName = "R", Description = "The roughness of the material\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity", NickName = "O", Description = "The opacity of the material\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Subsurface Scattering", NickName = "Ss", Description = "The amount of subsurface scattering\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Scattering Colour", NickName = "Sc", Description = "The subsurface scattering colour", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Scattering Radius", NickName = "Sr", Description = "The radius of the subsurface scattering\r\n[0.0..∞)", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Specular F0", NickName = "F0", Description = "The specular F0\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Specular Tint", NickName = "St", Description = "The specular tint\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Anisotropy", NickName = "A", Description = "The amount of anisotropy\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Anisotropy Rotation", NickName = "Ar", Description = "The anisotropic rotation\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Sheen", NickName = "S", Description = "The amount of sheen\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Sheen Tint", NickName = "St", Description = "The sheen tint\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Clearcoat", NickName = "C", Description = "The amount of clearcoat\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Clearcoat Bump", NickName = "Cb", Description = "The clearcoat bump texture slot", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Clearcoat Roughness", NickName = "Cr", Description = "The clearcoat roughness\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity IOR", NickName = "IOR", Description = "The opacity index of refraction", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity Roughness", NickName = "Or", Description = "The opacity roughness\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity Alpha", NickName = "Oa", Description = "The opacity alpha\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Emission Colour", NickName = "Ec", Description = "The emission colour of the material", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Emission Intensity", NickName = "Ei", Description = "The emission intensity\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Bump/Normal", NickName = "B", Description = "The bump or normal texture slot", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Displacement", NickName = "D", Description = "The displacement texture slot", Optional = true }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Ambient Occlusion", NickName = "Ao", Description = "The ambient occlusion texture slot", Optional = true }, ParamRelevance.Secondary),
        };

        /// <summary>
        /// Output definitions, in the same order as the inputs after the first two. SolveInstance
        /// writes them by position with its own running index, so each entry must stay aligned with
        /// the matching TrySetData call and the slot key it reads.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_ModelRenderMaterial { Name = "Material", NickName = "M", Description = "The Rhino model material." }, ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the material" }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Base Colour", NickName = "Bc", Description = "The base colour of the material" }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Metallic", NickName = "M", Description = "The amount of metallic finish of the material\r\n[0.0..1.0]" }, ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Roughness", NickName = "R", Description = "The roughness of the material\r\n[0.0..1.0]" }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity", NickName = "O", Description = "The opacity of the material\r\n[0.0..1.0]" }, ParamRelevance.Primary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Subsurface Scattering", NickName = "Ss", Description = "The amount of subsurface scattering\r\n[0.0..1.0]" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Scattering Colour", NickName = "Sc", Description = "The subsurface scattering colour" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Scattering Radius", NickName = "Sr", Description = "The radius of the subsurface scattering\r\n[0.0..∞)" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Specular F0", NickName = "F0", Description = "The specular F0\r\n[0.0..1.0]" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Specular Tint", NickName = "St", Description = "The specular tint\r\n[0.0..1.0]" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Anisotropy", NickName = "A", Description = "The amount of anisotropy\r\n[0.0..1.0]" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Anisotropy Rotation", NickName = "Ar", Description = "The anisotropic rotation\r\n[0.0..1.0]" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Sheen", NickName = "S", Description = "The amount of sheen\r\n[0.0..1.0]" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Sheen Tint", NickName = "St", Description = "The sheen tint\r\n[0.0..1.0]" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Clearcoat", NickName = "C", Description = "The amount of clearcoat\r\n[0.0..1.0]" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Clearcoat Bump", NickName = "Cb", Description = "The clearcoat bump texture slot" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Clearcoat Roughness", NickName = "Cr", Description = "The clearcoat roughness\r\n[0.0..1.0]" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity IOR", NickName = "IOR", Description = "The opacity index of refraction" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity Roughness", NickName = "Or", Description = "The opacity roughness\r\n[0.0..1.0]" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Opacity Alpha", NickName = "Oa", Description = "The opacity alpha\r\n[0.0..1.0]" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Emission Colour", NickName = "Ec", Description = "The emission colour of the material" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Emission Intensity", NickName = "Ei", Description = "The emission intensity\r\n[0.0..1.0]" }, ParamRelevance.Secondary),

            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Bump/Normal", NickName = "B", Description = "The bump or normal texture slot" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Displacement", NickName = "D", Description = "The displacement texture slot" }, ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelTextureSlot { Name = "Ambient Occlusion", NickName = "Ao", Description = "The ambient occlusion texture slot" }, ParamRelevance.Secondary),
        };

        protected override Bitmap Icon => Properties.Resources.RenderMaterial_PBR_24x24;

        /// <summary>
        /// Passes the display name, nickname, description, category and subcategory to the base
        /// component. The category and subcategory come from module-wide options.
        /// </summary>
        public Component_PhysicallyBasedMaterial()
          : base("Physically Based Material", "PBR Material", "Physically Based Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {

        }

        /// <summary>
        /// Both properties return the static arrays, so every instance of the component shares the
        /// same parameter definitions.
        /// </summary>
        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Reads all inputs, validates the material/name pair, builds or edits the PBR material
        /// when anything was supplied, and then publishes the material, its name and each of its
        /// slots.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Running position into the inputs array. Each read below advances it by one, so the
            // order of the reads must match the order of the array.
            var i = 0;
            // If reading the material or the name fails, the solve stops with no outputs. The slot
            // reads that follow ignore their result, and later code treats a null slot as not
            // supplied.
            if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderMaterial material)) { return; }
            if (!TryGetData(DA, inputs[i++].Param.Name, out string name)) { return; }

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot baseColour);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot metallic);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot roughness);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot opacity);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot subsurfaceScattering);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot subsurfaceScatteringColour);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot subsurfaceScatteringRadius);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot specularF0);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot specularTint);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot anisotropy);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot anisotropyRotation);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot sheen);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot sheenTint);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot clearcoat);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot clearcoatBump);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot clearcoatRoughness);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot opacityIOR);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot opacityRoughness);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot alpha);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot emissionColour);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot emissionIntensity);

            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot bump);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot displacement);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot ambientOcclusion);

            // The material and the name have different types, so they can only be the same
            // reference when both are null. This means valid is false exactly when neither a
            // material nor a name arrived.
            var valid = !ReferenceEquals(material, name);

            // The material and name checks run only when the component exposes more than the
            // single Material input.
            if (Params.Input.Count > 1)
            {
                if (!valid)
                {
                    // Inside this branch the name is null, so the warning is raised and the solve
                    // ends before any material is built.
                    if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
                        return;
                    }
                }

                // A supplied name must pass the model's component-name rule. A null name skips
                // this check because the existing material keeps its own name.
                if (name != default(string) && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid material name.");
                    return;
                }
            }

            // A new attribute set is built only when AnyHasValue finds a value among the name and
            // the slot inputs. Otherwise an incoming material is passed through unchanged. The
            // Material input itself is not part of this test.
            if (AnyHasValue(name, baseColour, metallic, roughness, opacity, subsurfaceScattering, subsurfaceScatteringColour, subsurfaceScatteringRadius, specularF0, specularTint, anisotropy, anisotropyRotation, sheen, sheenTint, clearcoat, clearcoatBump, clearcoatRoughness, opacityIOR, opacityRoughness, alpha, emissionColour, emissionIntensity, bump, displacement, ambientOcclusion))
            {
                // Editing starts from the incoming material's attributes when there is one, or
                // from a fresh attribute set when only a name was given.
                var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();

                // Clamp ranges passed to SetTextureSlot. The first limits values to 0..1. The
                // second only stops values from going below zero; it is used for emission colour
                // numbers.
                var range_clip01 = (min: 0.0, max: 1.0);
                var range_clip0inf = (min: 0.0, max: double.MaxValue);
                
                // The unit factor is taken from the active Rhino document, with millimeters
                // assumed when there is none. It scales the length-like values (the scattering
                // radius and the displacement amount) before they are stored.
                var modelUnits = Instances.ActiveRhinoDoc?.ModelUnits ?? LengthUnit.Millimeters;
                double metersPerModelUnit = LengthUnit.Scale(modelUnits, LengthUnit.Meters);
                
                // The name is only replaced when one was given, so editing a material without a
                // name keeps the material's existing name.
                if (name != default)
                {
                    attributes.Name = name;
                }

                // Every slot key below belongs to the PBR material type, so the render material is
                // first created, or replaced, as a PBR material.
                if (attributes.RenderMaterial == null)
                {
                    attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PhysicallyBasedMaterialType) as RenderMaterial;
                }
                else if (attributes.RenderMaterial.TypeId != ContentUuids.PhysicallyBasedMaterialType)
                {
                    // A render material of another type is swapped for a new PBR material.
                    // MatchData carries over whatever data the two types share, so the new
                    // material starts from the old one's settings instead of from defaults.
                    var pbr = RenderContentType.NewContentFromTypeId(ContentUuids.PhysicallyBasedMaterialType) as RenderMaterial;
                    pbr.MatchData(attributes.RenderMaterial);
                    attributes.RenderMaterial = pbr;
                }

                // Base colour, metallic and roughness all clamp both their number and their amount
                // to 0..1. For example, a roughness of 1.3 is stored as 1.0.
                if (baseColour != null)
                {
                    SetTextureSlot(baseColour, attributes, "pbr-base-color", range_clip01, range_clip01);
                }

                if (metallic != default)
                {
                    SetTextureSlot(metallic, attributes, "pbr-metallic", range_clip01, range_clip01);
                }

                if (roughness != default)
                {
                    SetTextureSlot(roughness, attributes, "pbr-roughness", range_clip01, range_clip01);
                }

                // When any slot in a group is supplied, a boolean field named for that group is
                // added to the render material. The same pattern repeats for each group below.
                if (baseColour != default || metallic != default || roughness != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-basic-metalrough", true);
                }

                if (subsurfaceScattering != default)
                {
                    SetTextureSlot(subsurfaceScattering, attributes, "pbr-subsurface", range_clip01, range_clip01);
                }

                if (subsurfaceScatteringColour != default)
                {
                    SetTextureSlot(subsurfaceScatteringColour, attributes, "pbr-subsurface-scattering-color", range_clip01, range_clip01);
                }

                // The scattering radius is a length, so it is handled inline instead of through
                // SetTextureSlot. Its number is scaled by the unit factor without clamping. With a
                // factor of 0.001, for example, a radius of 5 is stored as 0.005.
                if (subsurfaceScatteringRadius != default)
                {
                    if (subsurfaceScatteringRadius.Number is double sssr)
                    {
                        attributes.RenderMaterial?.Fields.Set("pbr-subsurface-scattering-radius", sssr * metersPerModelUnit);
                    }
                    else if (subsurfaceScatteringRadius.Color is Color4f ssrc)
                    {
                        // A colour given for the radius is reduced to its brightness, which is the
                        // average of its largest and smallest RGB channels, and then scaled. Pure
                        // red (1, 0, 0), for example, becomes 0.5 times the unit factor.
                        attributes.RenderMaterial?.Fields.Set("pbr-subsurface-scattering-radius", ssrc.AsSystemColor().GetBrightness() * metersPerModelUnit);
                    }

                    if (subsurfaceScatteringRadius.Texture != default)
                    {
                        // A supplied texture is attached as a child under the slot key. The next
                        // two steps switch the child slot on or off and set its amount.
                        attributes.RenderMaterial?.SetChild(subsurfaceScatteringRadius.Texture.ToRenderTexture(), "pbr-subsurface-scattering-radius");
                    }

                    if (subsurfaceScatteringRadius.Enabled != default)
                    {
                        attributes.RenderMaterial?.SetChildSlotOn("pbr-subsurface-scattering-radius", subsurfaceScatteringRadius.Enabled.Value, RenderContent.ChangeContexts.Program);
                    }

                    if (subsurfaceScatteringRadius.Amount != default)
                    {
                        // The radius amount is multiplied by the unit factor and by 100 with no
                        // clamping. With a factor of 0.001, for example, an amount of 2 becomes
                        // 0.2.
                        attributes.RenderMaterial?.SetChildSlotAmount("pbr-subsurface-scattering-radius", subsurfaceScatteringRadius.Amount.Value * metersPerModelUnit * 100, RenderContent.ChangeContexts.Program);
                    }
                }

                if (subsurfaceScattering != default || subsurfaceScatteringColour != default || subsurfaceScatteringRadius != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-subsurface", true);
                }

                if (specularF0 != default)
                {
                    SetTextureSlot(specularF0, attributes, "pbr-specular", range_clip01, range_clip01);
                }

                if (specularTint != default)
                {
                    SetTextureSlot(specularTint, attributes, "pbr-specular-tint", range_clip01, range_clip01);
                }

                if (specularF0 != default || specularTint != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-specularity", true);
                }

                if (anisotropy != default)
                {
                    SetTextureSlot(anisotropy, attributes, "pbr-anisotropic", range_clip01, range_clip01);
                }

                if (anisotropyRotation != default)
                {
                    SetTextureSlot(anisotropyRotation, attributes, "pbr-anisotropic-rotation", range_clip01, range_clip01);
                }

                if (anisotropy != default || anisotropyRotation != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-anisotropy", true);
                }

                if (sheen != default)
                {
                    SetTextureSlot(sheen, attributes, "pbr-sheen", range_clip01, range_clip01);
                }

                if (sheenTint != default)
                {
                    SetTextureSlot(sheenTint, attributes, "pbr-sheen-tint", range_clip01, range_clip01);
                }

                if (sheen != default || sheenTint != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-sheen", true);
                }

                if (clearcoat != default)
                {
                    SetTextureSlot(clearcoat, attributes, "pbr-clearcoat", range_clip01, range_clip01);
                }

                // The clearcoat bump slot has no scalar field, so only its texture, its on/off
                // state and its amount are written.
                if (clearcoatBump != default)
                {
                    if (clearcoatBump.Texture != default)
                    {
                        attributes.RenderMaterial?.SetChild(clearcoatBump.Texture.ToRenderTexture(), "pbr-clearcoat-bump");
                    }

                    if (clearcoatBump.Enabled != default)
                    {
                        attributes.RenderMaterial?.SetChildSlotOn("pbr-clearcoat-bump", clearcoatBump.Enabled.Value, RenderContent.ChangeContexts.Program);
                    }

                    if (clearcoatBump.Amount != default)
                    {
                        // The amount is clamped to 0..1 and stored as a percentage, so 0.35
                        // becomes 35 and 1.4 becomes 100.
                        attributes.RenderMaterial?.SetChildSlotAmount("pbr-clearcoat-bump", RhinoMath.Clamp(clearcoatBump.Amount.Value, 0.0, 1.0) * 100.0, RenderContent.ChangeContexts.Program);
                    }
                }

                if (clearcoatRoughness != default)
                {
                    SetTextureSlot(clearcoatRoughness, attributes, "pbr-clearcoat-roughness", range_clip01, range_clip01);
                }

                if (clearcoat != default || clearcoatBump != default || clearcoatRoughness != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-clearcoat", true);
                }

                if (opacity != default)
                {
                    SetTextureSlot(opacity, attributes, "pbr-opacity", range_clip01, range_clip01);
                }

                if (opacityIOR != default)
                {
                    // The index of refraction clamps its number to 0..5 instead of 0..1, so 7 is
                    // stored as 5. Its amount still uses 0..1.
                    SetTextureSlot(opacityIOR, attributes, "pbr-opacity-ior", (0.0, 5.0), range_clip01);
                }

                if (opacityRoughness != default)
                {
                    SetTextureSlot(opacityRoughness, attributes, "pbr-opacity-roughness", range_clip01, range_clip01);
                }

                if (alpha != default)
                {
                    SetTextureSlot(alpha, attributes, "pbr-alpha", range_clip01, range_clip01);
                }

                if (opacity != default || opacityIOR != default || opacityRoughness != default || alpha != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-opacity", true);
                }

                if (emissionColour != default)
                {
                    // Emission colour numbers are only clamped below zero. If the slot's field is
                    // a colour field, however, SetTextureSlot clamps a number to 0..1 anyway when
                    // it converts it to grey.
                    SetTextureSlot(emissionColour, attributes, "pbr-emission", range_clip0inf, range_clip01);
                }

                if (emissionIntensity != default)
                {
                    // Emission intensity is written under a key without the pbr- prefix, and the
                    // output step reads back the same key.
                    SetTextureSlot(emissionIntensity, attributes, "emission-multiplier", range_clip01, range_clip01);
                }

                if (emissionColour != default || emissionIntensity != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-emission", true);
                }

                // Bump, displacement and ambient occlusion have only texture, on/off and amount
                // settings, so they are written inline.
                if (bump != default)
                {
                    if (bump.Texture != default)
                    {
                        attributes.RenderMaterial?.SetChild(bump.Texture.ToRenderTexture(), "pbr-bump");
                    }

                    if (bump.Enabled != default)
                    {
                        attributes.RenderMaterial?.SetChildSlotOn("pbr-bump", bump.Enabled.Value, RenderContent.ChangeContexts.Program);
                    }

                    if (bump.Amount != default)
                    {
                        attributes.RenderMaterial?.SetChildSlotAmount("pbr-bump", RhinoMath.Clamp(bump.Amount.Value, 0.0, 1.0) * 100.0, RenderContent.ChangeContexts.Program);
                    }
                }

                if (displacement != default)
                {
                    if (displacement.Texture != default)
                    {
                        attributes.RenderMaterial?.SetChild(displacement.Texture.ToRenderTexture(), "pbr-displacement");
                    }

                    if (displacement.Enabled != default)
                    {
                        attributes.RenderMaterial?.SetChildSlotOn("pbr-displacement", displacement.Enabled.Value, RenderContent.ChangeContexts.Program);
                    }

                    if (displacement.Amount != default)
                    {
                        // The displacement amount is a length, so like the scattering radius it is
                        // scaled by the unit factor and then by 100, with no clamping.
                        attributes.RenderMaterial?.SetChildSlotAmount("pbr-displacement", displacement.Amount.Value * metersPerModelUnit * 100, RenderContent.ChangeContexts.Program);
                    }
                }

                if (bump != default || displacement != default)
                {
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-bump-displacement", true);
                }

                if (ambientOcclusion != default)
                {
                    if (ambientOcclusion.Texture != default)
                    {
                        attributes.RenderMaterial?.SetChild(ambientOcclusion.Texture.ToRenderTexture(), "pbr-ambient-occlusion");
                    }

                    if (ambientOcclusion.Enabled != default)
                    {
                        attributes.RenderMaterial?.SetChildSlotOn("pbr-ambient-occlusion", ambientOcclusion.Enabled.Value, RenderContent.ChangeContexts.Program);
                    }

                    if (ambientOcclusion.Amount != default)
                    {
                        attributes.RenderMaterial?.SetChildSlotAmount("pbr-ambient-occlusion", RhinoMath.Clamp(ambientOcclusion.Amount.Value, 0.0, 1.0) * 100.0, RenderContent.ChangeContexts.Program);
                    }

                    // Unlike the other groups, the ambient occlusion flag is added inside its own
                    // block, because that group has just one slot.
                    attributes.RenderMaterial?.Fields.Add("pbr-show-ui-ambient-occlusion", true);
                }

                // The edited attributes are turned back into a model material. If the result is
                // not a ModelRenderMaterial, the cast gives null and no outputs are set.
                material = attributes.ToModelData() as ModelRenderMaterial;
            }

            // Outputs are produced for a passed-through material as well as for a newly built one.
            // Each slot is read back from the material itself, not from the inputs.
            if (material != default)
            {
                // Running position into the outputs array. It advances in the same order in which
                // the outputs are declared.
                var j = 0;

                // Each value is passed as a lambda, so it is worked out when TrySetData asks for
                // it.
                TrySetData(DA, outputs[j++].Param.Name, () => valid ? material : material);
                TrySetData(DA, outputs[j++].Param.Name, () => material.Name);

                // Each slot key must match the key used when writing the slot above. Otherwise the
                // output reads a different slot from the one the input wrote.
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-base-color"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-metallic"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-roughness"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-opacity"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-subsurface"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-subsurface-scattering-color"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-subsurface-scattering-radius"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-specular"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-specular-tint"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-anisotropic"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-anisotropic-rotation"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-sheen"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-sheen-tint"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-clearcoat"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-clearcoat-bump"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-clearcoat-roughness"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-opacity-ior"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-opacity-roughness"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-alpha"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-emission"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("emission-multiplier"));

                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-bump"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-displacement"));
                TrySetData(DA, outputs[j++].Param.Name, () => material.GetTextureSlot("pbr-ambient-occlusion"));
            }
        }

        /// <summary>
        /// Writes one texture slot into the render material under slotName. A number or colour is
        /// written to the slot's field, clamped by numberRange if one is given; the texture is
        /// attached as a child; the on/off state is set; and the amount is clamped first by
        /// amountRange and then to 0..1 before it is stored as a percentage. Returns false without
        /// changing anything when the slot, the render material or the key is missing, and true
        /// otherwise.
        /// </summary>
        private bool SetTextureSlot(ModelTextureSlot textureSlot, ModelRenderMaterial.Attributes attributes, string slotName, (double min, double max)? numberRange, (double min, double max)? amountRange)
        {
            #region Input validation

            if (textureSlot == default)
            {
                return false;
            }

            if (attributes?.RenderMaterial == default)
            {
                return false;
            }

            if (string.IsNullOrEmpty(slotName))
            {
                return false;
            }

            #endregion

            // The scalar value is written only when the material has a field under this key.
            // Texture, on/off state and amount are still applied when it has none.
            if (attributes.RenderMaterial.Fields.GetField(slotName) is Field slotField)
            {
                // A numeric field prefers the slot's number. When only a colour is given, its
                // brightness is used: for example, (0.2, 0.6, 1.0) gives (1.0 + 0.2) / 2 = 0.6.
                if (slotField is DoubleField doubleField)
                {
                    if (textureSlot.Number is double number)
                    {
                        // With the range (0, 5), for example, 7 becomes 5. When no range is given,
                        // the number is stored as it is.
                        doubleField.Value = numberRange is var (min, max) ? RhinoMath.Clamp(number, min, max) : number;
                    }
                    else if (textureSlot.Color is Color4f color)
                    {
                        doubleField.Value = color.AsSystemColor().GetBrightness();
                    }
                }
                else if (slotField is Color4fField colorField)
                {
                    // A colour field prefers the slot's colour and stores it unchanged.
                    if (textureSlot.Color is Color4f color)
                    {
                        colorField.Value = color;
                    }
                    else if (textureSlot.Number is double number)
                    {
                        // A number given for a colour field is clamped to 0..1 and turned into an
                        // opaque grey, so 0.4 gives (0.4, 0.4, 0.4, 1) and 1.7 gives white.
                        var value = (float)RhinoMath.Clamp(number, 0.0, 1.0);
                        colorField.Value = new Color4f(value, value, value, 1.0f);
                    }
                }
            }

            // The texture is converted into a render texture and set as the child under the same
            // key as the field, so the field and the texture describe the same slot.
            if (textureSlot.Texture != default)
            {
                attributes.RenderMaterial.SetChild(textureSlot.Texture.ToRenderTexture(), slotName);
            }

            // Enabled is nullable, so the slot's on/off state changes only when the input states
            // it explicitly.
            if (textureSlot.Enabled != default)
            {
                attributes.RenderMaterial.SetChildSlotOn(slotName, textureSlot.Enabled.Value, RenderContent.ChangeContexts.Program);
            }

            if (textureSlot.Amount != default)
            {
                // Clamping by amountRange and then again to 0..1 means the amount cannot go past
                // 0..1, even for a wider range. For example, 0.35 is stored as 35, and 2 with
                // range (0, 5) is stored as 100.
                var amount = amountRange is var (min, max) ? RhinoMath.Clamp(textureSlot.Amount.Value, min, max) : textureSlot.Amount.Value;
                attributes.RenderMaterial.SetChildSlotAmount(slotName, RhinoMath.Clamp(amount, 0.0, 1.0) * 100.0, RenderContent.ChangeContexts.Program);
            }

            // True only says that the inputs were present; it does not report whether the key
            // matched a field.
            return true;
        }
    }
}
