/*
 * Creates or edits a Rhino blend texture from Grasshopper inputs and writes its settings back out.
 * SolveInstance reads each input in the order the static inputs array lists them, checks that a
 * texture or a name was supplied, and starts from the incoming texture's attributes or from fresh
 * ones. It then forces the content to the blend texture type and writes each supplied value into a
 * named field or child slot. Finally it reads those same field and child names back out, in the
 * order of the outputs array.
 */
using System;
using System.Linq;

using Rhino.Render;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Provides an Grasshopper component to create or modify blend texture content for use in a material in Rhino.
    /// </summary>
    public class Component_BlendTexture : ZuiComponent
    {
        #region Constructor

        /// <summary>
        /// Constructor of Component
        /// </summary>
        public Component_BlendTexture()
            : base("Blend Texture", "Blend Texture", "Blend two colors (or textures) together to create a new texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        #region Component properties

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.senary;
        /// <inheritdoc />
        public override Guid ComponentGuid => new Guid("{b6fe4db6-f943-4af4-a004-0c4a7c6aaed5}");
        /// <inheritdoc />
        protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderBlendTexture_24x24;

        #endregion
        #endregion

        #region Inputs & Outputs

        /// <inheritdoc />
        protected override ParamDefinition[] Inputs => inputs;
        /// <inheritdoc />
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// The order of these definitions is the order SolveInstance reads them in, through the
        /// shared counter; reordering them without changing the reads would bind values to the
        /// wrong variables.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
          new ParamDefinition(new Param_ModelRenderTexture { Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
          new ParamDefinition(new Param_String          { Name = "Name",    NickName = "N", Description = "Name",    Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelTextureSlot{ Name = "Colour 1", NickName = "C1", Description = "The first colour of the blend texture", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelTextureSlot{ Name = "Colour 2", NickName = "C2", Description = "The second colour of the blend texture", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelTextureSlot{ Name = "Blend Factor", NickName = "Bf", Description = "The blend factor", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Super Sample", NickName = "Ss", Description = "Super Sample", Optional = true }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Mirrors the inputs one for one, so an edited texture's current settings can be read back
        /// and wired into another instance.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
          new ParamDefinition(new Param_ModelRenderTexture{ Name = "Texture",    NickName = "T",  Description = "Texture" }, ParamRelevance.Binding),
          new ParamDefinition(new Param_String           { Name = "Name",       NickName = "N",  Description = "Name" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 1",   NickName = "C1", Description = "The first colour of the blend texture" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 2",   NickName = "C2", Description = "The second colour of the blend texture" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelTextureSlot { Name = "Blend Factor", NickName = "Bf", Description = "The blend factor" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean          { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean          { Name = "Super Sample", NickName = "Ss", Description = "Super Sample", Optional = true }, ParamRelevance.Primary),
        };

        #endregion

        #region Methods

        /// <inheritdoc />
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            #region Inputs

            int i = 0;

            // If the Texture input cannot be read, the solve stops here before any other input is
            // touched.
            if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderTexture texture))
                return;

            TryGetData(DA, inputs[i++].Param.Name, out string name);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot colourOne);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot colourTwo);
            TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot blendFactor);
            // Nullable flags keep "not supplied" apart from false, so an unset input leaves the
            // existing field value alone.
            TryGetData(DA, inputs[i++].Param.Name, out bool? swapColours);
            TryGetData(DA, inputs[i++].Param.Name, out bool? superSample);

            // A texture counts as usable when there is something to modify (a texture) or a name
            // to create one under.
            bool valid = texture != null || name != null;

            // These checks run only when more than the Texture input is shown on the component.
            if (Params.Input.Count > 1)
            {
                // When neither a texture nor a name arrived, name is null, so this branch warns
                // and stops.
                if (!valid && (string.IsNullOrEmpty(name) || (Params.Input.Sum(x => x.VolatileDataCount) > 0)))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                    return;
                }

                // A supplied name must pass Rhino's component name rule before anything is built
                // with it.
                if ((name != null) && !Rhino.DocObjects.ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }

            #endregion

            // A texture is built or rebuilt only when the helper reports a value among these
            // edits; otherwise the incoming texture is passed through unchanged.
            if (AnyHasValue(name, colourOne, colourTwo, blendFactor, swapColours, superSample))
            {
                // Editing starts from a copy of the incoming texture's attributes, or from empty
                // attributes when creating a new one.
                var attr = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

                if (name != null)
                    attr.Name = name;

                // Empty content becomes a new blend texture, and content of another type is
                // replaced by one, so the field names used below always refer to a blend texture.
                if (attr.RenderTexture == null)
                    attr.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.BlendTextureType) as RenderTexture;
                else if (attr.RenderTexture.TypeId != ContentUuids.BlendTextureType)
                {
                    var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.BlendTextureType) as RenderTexture;
                    // MatchData carries over whatever the old content shares with the new blend
                    // texture before the old content is replaced.
                    newTexture.MatchData(attr.RenderTexture);

                    attr.RenderTexture = newTexture;
                }

                if (blendFactor != null)
                {
                    // A number takes precedence over a colour and is clamped to 0..1, so 1.7
                    // becomes 1.0 and -0.2 becomes 0.0. Otherwise the colour's HSL brightness is
                    // used, so pure red (255,0,0) gives 0.5.
                    if (blendFactor.Number is double numericValue)
                        attr.RenderTexture.Fields.Set("blend-factor", Rhino.RhinoMath.Clamp(numericValue, 0.0, 1.0));
                    else if (blendFactor.Color is { } colourValue)
                        attr.RenderTexture.Fields.Set("blend-factor", colourValue.AsSystemColor().GetBrightness());

                    // A texture in the blend factor slot becomes the "blend-texture" child,
                    // whether or not a number or colour was also given.
                    if (blendFactor.Texture != null)
                        attr.RenderTexture.SetChild(blendFactor.Texture.ToRenderTexture(), "blend-texture");

                    // The slot's Enabled state maps to the "texture-on" field, which is only
                    // written when Enabled is set.
                    if (blendFactor.Enabled != null)
                        attr.RenderTexture.Fields.Set("texture-on", blendFactor.Enabled.Value);
                }

                // Each colour slot is applied to its own child slot, and a null slot leaves the
                // existing colour as it is.
                colourOne?.ApplyToChildSlot(attr.RenderTexture, "color-one", SlotType.Color);
                colourTwo?.ApplyToChildSlot(attr.RenderTexture, "color-two", SlotType.Color);

                if (superSample != null)
                    attr.RenderTexture.Fields.Set("super-sample", superSample.Value);

                if (swapColours != null)
                    attr.RenderTexture.Fields.Set("swap-colors", swapColours.Value);

                // The edited attributes are turned back into model data, replacing the texture
                // variable that the outputs read from.
                texture = attr.ToModelData() as ModelRenderTexture;
            }

            #region Outputs

            // Without a texture, from the input or built above, no outputs are set.
            if (texture != null)
            {
                i = 0;
                // The underlying render texture is needed to look up the blend child for the blend
                // factor output.
                var renderTexture = (texture?.Attribs as ModelRenderTexture.Attributes)?.RenderTexture;
                // The texture is only output when valid is true, that is, when a texture or a name
                // was supplied.
                TrySetData(DA, outputs[i++].Param.Name, () => valid ? texture : null);
                TrySetData(DA, outputs[i++].Param.Name, () => texture.Name);
                TrySetData(DA, outputs[i++].Param.Name, () => texture.GetTextureSlot("color-one"));
                TrySetData(DA, outputs[i++].Param.Name, () => texture.GetTextureSlot("color-two"));
                // The blend factor output is put back together from the "blend-factor" field and
                // the "blend-texture" child, in the same shape the input slot takes.
                TrySetData(DA, outputs[i++].Param.Name, () => new ModelTextureSlot.Attributes
                {
                    Number = texture.GetFieldValue<double>("blend-factor"),
                    Texture = (ModelRenderTexture) (renderTexture?.FindChild("blend-texture") as RenderTexture),
                });
                TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
                TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
            }

            #endregion
        }

        #endregion
    }
}
