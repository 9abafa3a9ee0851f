/*
 * Defines a Grasshopper component that creates a Rhino bitmap render texture or edits an existing
 * one, then reports the texture's settings. SolveInstance reads the optional inputs in the order
 * of the static inputs array. If any value arrived, it copies the incoming texture's attributes,
 * or starts fresh ones. It makes sure the underlying render content is a bitmap texture, writes
 * each supplied setting into it, and rebuilds the texture. The outputs are then filled, in the
 * order of the outputs array, from the resulting texture's own fields rather than from the inputs.
 */
using Grasshopper.Kernel;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_BitmapTexture : ZuiComponent
    {
        /// <summary>
        /// Places the component in the sixth exposure group of its ribbon panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.senary;

        /// <summary>
        /// Grasshopper uses this id to find the component in saved definitions, so it must stay
        /// fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{dd1a8e3a-8863-4301-a661-ea2ad9e4efc6}");

        protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderBasicTexture_24x24;

        #region Inputs / Outputs

        /// <summary>
        /// SolveInstance reads these by position through an incrementing index, so reordering or
        /// inserting entries must be matched by the order of its TryGetData calls.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String() { Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition
            (
                new Grasshopper.Kernel.Parameters.Param_FilePath()
                {
                    Name = "File Path",
                    NickName = "F",
                    Description = "File Path",
                    FileFilter = "All supported formats |*.bmp;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.tga;*.dds|Windows Bitmap (*.bmp)|*.bmp|JPEG - JFIF Compliant (*.jpg,*.jpeg)|*.jpg;*.jpeg|Portable Network Graphics (*.png)|*.png|Tagged Image File Format (*.tif,*.tiff)|*.tif;*.tiff|Truevision Targa (*.tga)|*.tga|DDS files (*.dds)|*.dds|All files (*.*)|*.*",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Use Colour Mask", NickName = "Cm", Description = "Use Colour Mask", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Colour() { Name = "Mask Colour", NickName = "Mc", Description = "Mask Colour", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Mask Tolerance", NickName = "Mt", Description = "Mask Tolerance\r\n[0.0..1.0]", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Use Alpha Channel", NickName = "Ac", Description = "Use Alpha Channel", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Mirror Alt Tiles", NickName = "Ma", Description = "Mirror Alternate Tiles", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Filter", NickName = "F", Description = "Filter", Optional = true }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Filled by position in the same way, so this order must match the TrySetData calls at the
        /// end of SolveInstance.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String() { Name = "Name", NickName = "N", Description = "Name" }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String() { Name = "File Path", NickName = "F", Description = "File Path" }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Use Colour Mask", NickName = "Cm", Description = "Use Colour Mask" }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Colour() { Name = "Mask Colour", NickName = "Mc", Description = "Mask Colour" }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Mask Tolerance", NickName = "Mt", Description = "Mask Tolerance\r\n[0.0..1.0]" }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Use Alpha Channel", NickName = "Ac", Description = "Use Alpha Channel", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Mirror Alt Tiles", NickName = "Ma", Description = "Mirror Alternate Tiles" }, ParamRelevance.Primary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Filter", NickName = "F", Description = "Filter" }, ParamRelevance.Primary),
        };

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        #endregion

        public Component_BitmapTexture()
          : base("Bitmap Texture", "Bitmap Texture",
              "Create a bitmap texture from an image file",
              ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        /// <summary>
        /// Checked against Path.GetExtension, which keeps the leading dot, and compared without
        /// regard to case. For example, "Wood.PNG" gives ".PNG" and is accepted. It also accepts
        /// ".jpe", which the file dialog filter does not list.
        /// </summary>
        static readonly HashSet<string> FileFormats = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { ".bmp", ".jpg", ".jpeg", ".jpe", ".png", ".tif", ".tiff", ".tga", ".dds" };

        /// <summary>
        /// The only exit that writes outputs is the block at the end, and outputs are written only
        /// when a texture exists by then.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;

            // Only a failed read of the Texture input stops the solve here; the other reads leave
            // their variable null when no value arrives.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Grasshopper.Rhinoceros.Render.ModelRenderTexture texture))
                return;

            TryGetData(DA, inputs[inputIndex++].Param.Name, out string name);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out string filePath);

            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? useColourMask);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out System.Drawing.Color? maskColour);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? maskTolerance);

            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? useAlphaChannel);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? mirrorAlternateTiles);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? filter);

            // ModelRenderTexture and string are unrelated types, so the two references can only be
            // equal when both are null. This makes valid false exactly when neither a texture nor
            // a name was given.
            bool valid = (object)texture != (object)name;

            // These checks run only when inputs beyond Texture are shown on the component.
            if (Params.Input.Count > 1)
            {
                // When valid is false, name is null, so the IsNullOrEmpty test always passes. With
                // no texture and no name, a file path is then the only thing that lets the solve
                // continue.
                if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    if (filePath == null)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' or 'File Path' to create a new texture, or use the 'Texture' input to modify an existing one.");
                        return;
                    }
                }

                // A null name skips the check; a non-null name that Rhino rejects as a component
                // name stops the solve with an error.
                if (name != null && !Rhino.DocObjects.ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }

            // If nothing but the texture was supplied, this block is skipped and the incoming
            // texture passes through unchanged.
            if (AnyHasValue(name, filePath, useColourMask, maskColour, maskTolerance, useAlphaChannel, mirrorAlternateTiles, filter))
            {
                // Works on an attributes copy, so the incoming texture object itself is not
                // edited; a missing texture starts from empty attributes.
                var attribs = texture?.ToAttributes() ?? new Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes();

                if (name != null) attribs.Name = name;

                // A missing render content is replaced with a new bitmap texture.
                if (attribs.RenderTexture == null)
                    attribs.RenderTexture = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BitmapTextureType) as Rhino.Render.RenderTexture;
                else if (attribs.RenderTexture.TypeId != Rhino.Render.ContentUuids.BitmapTextureType)
                {
                    // Content of another texture type is swapped for a new bitmap texture, and
                    // MatchData carries over the data the two share.
                    var newTexture = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BitmapTextureType) as Rhino.Render.RenderTexture;
                    newTexture.MatchData(attribs.RenderTexture);
                    attribs.RenderTexture = newTexture;
                }

                if (filePath != null)
                {
                    // A wrong extension is an error and aborts before the texture is rebuilt, so
                    // nothing is output.
                    if (!FileFormats.Contains(Path.GetExtension(filePath)))
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not the correct format.");
                        return;
                    }

                    // A missing file only warns; the path is still stored.
                    if (!File.Exists(filePath))
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{filePath}' does not exist.");
                    }

                    attribs.RenderTexture.Filename = filePath;
                    // Uses the file name as the texture name only when no name came in and none is
                    // held. For example, "C:\maps\Wood.png" gives "Wood".
                    if (string.IsNullOrEmpty(attribs.Name)) attribs.Name = Path.GetFileNameWithoutExtension(filePath);
                }

                // Each setting below is written only when its input arrived, so an edited texture
                // keeps every field that was not supplied.
                if (useColourMask != null)
                    attribs.RenderTexture.Fields.Set("has-transparent-color", useColourMask.Value);

                if (maskColour != null)
                    attribs.RenderTexture.Fields.Set("transparent-color", new Rhino.Display.Color4f(maskColour.Value));

                // Keeps the tolerance within 0 to 1. For example, 1.5 is stored as 1.0 and -0.2 as
                // 0.0.
                if (maskTolerance != null)
                    attribs.RenderTexture.Fields.Set("transparent-color-sensitivity", Rhino.RhinoMath.Clamp(maskTolerance.Value, 0.0, 1.0));

                if (useAlphaChannel != null)
                    attribs.RenderTexture.Fields.Set("use-alpha-channel", useAlphaChannel.Value);

                if (mirrorAlternateTiles != null)
                    attribs.RenderTexture.Fields.Set("mirror-alternate-tiles", mirrorAlternateTiles.Value);

                if (filter != null)
                    attribs.RenderTexture.Fields.Set("filter", filter.Value);

                // If the rebuilt model data is not a ModelRenderTexture, the cast gives null and
                // no outputs are set.
                texture = attribs.ToModelData() as Grasshopper.Rhinoceros.Render.ModelRenderTexture;
            }

            {
                // Advances once per TrySetData call, so each value lands in the output at the same
                // position in the outputs array.
                int outputIndex = 0;

                if (texture != null)
                {
                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture);

                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.Name);
                    // The file path is read back from the stored render content, so it reflects
                    // what the texture holds. A texture without render content outputs null.
                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => (texture.Attribs as Grasshopper.Rhinoceros.Render.ModelRenderTexture.Attributes).RenderTexture?.Filename);

                    // These read back the fields written above by the same keys, so the outputs
                    // show the texture's current state, including values that were not supplied as
                    // inputs.
                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("has-transparent-color"));
                    // The null-conditional yields null when the texture has no transparent colour
                    // field.
                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<Rhino.Display.Color4f>("transparent-color")?.AsSystemColor());
                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<double>("transparent-color-sensitivity"));

                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("use-alpha-channel"));
                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("mirror-alternate-tiles"));
                    TrySetData(DA, outputs[outputIndex++].Param.Name, () => texture.GetFieldValue<bool>("filter"));
                }
            }
        }
    }
}
