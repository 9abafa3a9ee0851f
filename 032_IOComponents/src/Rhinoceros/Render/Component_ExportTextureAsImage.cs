/*
 * Validates a model texture, an image path and a pixel size, then on request renders the texture
 * into an image file at that size. SolveInstance reads inputs by the names in the static input
 * table, rejects blank paths and paths whose extension is not in a fixed list of image formats,
 * and takes the export decision from the Export input or, when that gives no value, from the
 * canvas button. Before saving, width and height are clamped into a valid range. When not
 * exporting, an existing file at the path still counts as the result. CreateAttributes installs
 * the button attributes that SolveInstance reads.
 */
using System;
using System.Collections.Generic;
using Rhino.Geometry;
using Grasshopper.Kernel;
using Grasshopper;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Special;
using System.Drawing;
using Grasshopper.Kernel.Parameters;
using Parameters = Grasshopper.Kernel.Parameters;
using System.Windows.Forms;
using GH_IO.Serialization;
using Grasshopper.Kernel.Geometry;
using Grasshopper.Rhinoceros;
using Grasshopper.GUI;
using System.Drawing.Drawing2D;
using System.Windows.Threading;
using ParamsRex = Grasshopper.Rhinoceros.Render.Params;
using Rhino.UI.Shading;
using Grasshopper.Rhinoceros.Render;
using Rhino.Render;
using Rhino.UI;
using Rhino;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Render.Params;
using static Rhino.Render.RenderContent;
using System.IO;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_ExportTextureAsImage : ZuiComponent
    {
        /// <summary>
        /// Button attributes; the button is visible only while no input parameter is named
        /// "Export", so it stands in for that input when the input is hidden.
        /// </summary>
        class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner) { }

            protected override bool Visible => Owner.Params.IndexOfInputParam("Export") < 0;

            protected override string DisplayText => "Export";
        }

        #region Inputs and outputs params

        /// <summary>
        /// SolveInstance reads these by position through a running index, so the array order and
        /// the order of the TryGetData calls must stay aligned.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
                new ParamDefinition(new Param_ModelRenderTexture
                {
                    Name = "Texture",
                    NickName = "T",
                    Description = "The Rhino model texture."
                }),
                new ParamDefinition(new Param_FilePath
                {
                    Name = "File Path",
                    NickName = "F",
                    Description = "Location to save the image file. Acceptable file formats include: .bmp, .jpg, .png, .tif, .tga, .hdr, and .exr",
                    FileFilter = "All supported formats |*.bmp;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.tga;*.hdr;*.exr"
                               + "|Windows Bitmap (*.bmp)|*.bmp"
                               + "|JPEG - JFIF Compliant (*.jpg,*.jpeg)|*.jpg;*.jpeg"
                               + "|Portable Network Graphics (*.png)|*.png"
                               + "|Tagged Image File Format (*.tif,*.tiff)|*.tif;*.tiff"
                               + "|Truevision Targa (*.tga)|*.tga"
                               + "|HDRi files (*.hdr)|*.hdr"
                               + "|OpenEXR files (*.exr)|*.exr"
                               + "|All files (*.*)|*.*"
                }),
                new ParamDefinition(new Param_Integer
                {
                    Name = "Width",
                    NickName = "W",
                    Description = "Image Width (pixels)"
                }.SetDefaultValue(2048), ParamRelevance.Primary),
                new ParamDefinition(new Param_Integer
                {
                    Name = "Height",
                    NickName = "H",
                    Description = "Image Height (pixels)"
                }.SetDefaultValue(2048), ParamRelevance.Primary),
                new ParamDefinition(new Param_Boolean
                {
                    Name = "Overwrite",
                    NickName = "O",
                    Description = "Overwrite Existing File"
                }.SetDefaultValue(false), ParamRelevance.Primary),
                new ParamDefinition(new Param_Boolean
                {
                    Name = "Export",
                    NickName = "E",
                    Description = "Export"
                }.SetDefaultValue(false), ParamRelevance.Secondary)
        };

        /// <summary>
        /// Filled positionally in SolveInstance: texture, path, then the exported flag.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
                new ParamDefinition(new Param_ModelRenderTexture
                {
                    Name = "Texture",
                    NickName = "T",
                    Description = "The Rhino model texture."
                }),
                new ParamDefinition(new Param_String
                {
                    Name = "File Path",
                    NickName = "F",
                    Description = "Image File Path"
                }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Boolean
                {
                    Name = "Exported",
                    NickName = "E",
                    Description = "Exported"
                }, ParamRelevance.Primary)
        };

        #endregion

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

        /// <inheritdoc />
        public override Guid ComponentGuid => new Guid("{e5533f6d-ccd4-409f-b53c-53c1599a9564}");

        protected override System.Drawing.Bitmap Icon => IOComponents.Properties.Resources.ExportRenderTextureAsImage_24x24;

        public Component_ExportTextureAsImage()
            : base("Save Texture Image", "Save Image", "Save a texture as an image.", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// A failed TryGetData ends the solve with no outputs; after validation the local exported,
        /// a path or null, drives all three outputs.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out string filePath)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out int? width)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out int? height)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? overwrite)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? export)) { return; }

            if (String.IsNullOrWhiteSpace(filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid file path.");
                return;
            }

            // The extension is compared case-insensitively against this list, which also accepts
            // ".jpe" and ".hdri" beyond the file-dialog filter; "photo.PNG" passes, "photo.gif" or
            // a path without extension stops the solve with an error.
            bool foundExtension = false; 
            foreach(var extension in new List<string>() {".bmp",".jpg",".jpeg",".jpe",".png",".tif",".tiff",".tga",".hdr",".hdri",".exr"})
            {
                if (String.Equals(Path.GetExtension(filePath), extension, StringComparison.OrdinalIgnoreCase))
                {
                    foundExtension = true;
                    break;
                }
                   
            }
            if (!foundExtension)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not the correct format.");
                return;
            }

            string exported = null;
            // No Export value means the button's Pressed state decides; the cast relies on
            // CreateAttributes having installed CustomAttributes.
            export = export ?? ((CustomAttributes)this.Attributes).Pressed;
            if (export.HasValue && export.Value && !(texture is null))
            {
                var destinationFile = new System.IO.FileInfo(filePath);
                // An existing file without Overwrite only warns and leaves exported null; the
                // read-only test is reached only when overwriting is allowed or the file is
                // absent.
                if (!overwrite.GetValueOrDefault() && destinationFile.Exists)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{filePath}' already exists");
                }
                else if (destinationFile.Exists && destinationFile.IsReadOnly)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File {filePath} is marked a read-only.");
                }
                else
                {
                    var maxResolution = 16384;

                    // A missing size becomes 256 before clamping into 1..16384, so 0 becomes 1, -5
                    // becomes 1 and 20000 becomes 16384, and .Value below is then never null.
                    width = RhinoMath.Clamp(width ?? 256, 1, maxResolution);
                    height = RhinoMath.Clamp(height ?? 256, 1, maxResolution);

                    // The warning fires whenever either side ends at the cap, for example a width
                    // of 20000 clamped to 16384, but also an input of exactly 16384; clamping up
                    // from 0 to 1 raises no warning.
                    if(height >= maxResolution || width >= maxResolution) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Maximum resolution in any dimension is 16k pixels. Image dimensions have been adjusted accordingly."); }

                    // Only a true return sets exported; on false an error is raised and the
                    // outputs stay empty.
                    bool saveSucceded = texture.AsRenderTexture().SaveAsImage(filePath, width.Value, height.Value, 32);
                    if (!saveSucceded)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' could not be saved.");
                    }
                    else
                    {
                        exported = filePath;
                    }
                }
            }
            else if (System.IO.File.Exists(filePath))
            {
                // Not exporting, a file already at the path is reported, giving the texture and
                // path outputs with the Exported flag false.
                exported = filePath;
            }

            index = 0;
            // The texture passes through only when a file is reported, so an invalid or absent
            // file yields no texture downstream.
            TrySetData(DA, outputs[index++].Param.Name, () => exported == null ? null : texture);
            TrySetData(DA, outputs[index++].Param.Name, () => exported);
            // True only for a save performed in this solve; a file that merely exists gives false.
            TrySetData(DA, outputs[index++].Param.Name, () => exported != null && export.GetValueOrDefault());
        }

        public override void CreateAttributes()
        {
            // Must stay CustomAttributes, since SolveInstance casts Attributes to this type to
            // read the button state.
            m_attributes = new CustomAttributes(this);
        }
    }
}
