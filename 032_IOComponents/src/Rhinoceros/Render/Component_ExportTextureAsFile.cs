/*
 * Validates a model texture and an .rtex destination path, then on request writes the texture to
 * that file through its render-texture form, optionally embedding support files. SolveInstance
 * reads the inputs by the names in the static input table, rejects blank or non-.rtex paths, and
 * decides whether to write from the Export input or, when that gives no value, from the canvas
 * button. When not exporting, an already existing file still counts as the result, so downstream
 * components see the last export. The button attributes are installed by CreateAttributes, and
 * SolveInstance casts Attributes to them.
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
using Rhino;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Render.Params;
using System.IO;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_ExportTextureAsFile : ZuiComponent
    {
        /// <summary>
        /// Button attributes for the component; the button is drawn only while no input parameter
        /// named "Export" exists, so the canvas button and the Export input do not both show.
        /// </summary>
        class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner) { }

            protected override bool Visible => Owner.Params.IndexOfInputParam("Export") < 0;

            protected override string DisplayText => "Export";
        }

        #region Inputs and outputs params

        /// <summary>
        /// Order matters: SolveInstance walks this array with a running index, so the TryGetData
        /// calls must match these positions one for one.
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
                    Description = "Location to save the texture file.",
                    FileFilter = "All supported formats (*.rtex)|*.rtex;"
                               + "|Rhino texture files (*.rtex)|*.rtex"
                               + "|All files (*.*)|*.*"
                }),
                new ParamDefinition(new Param_Boolean
                {
                    Name = "Embed",
                    NickName = "E",
                    Description = "Embed support files such as bitmap textures",
                    Optional = true
                }, ParamRelevance.Primary),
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
        /// SolveInstance also reads this array positionally, so outputs are filled in this order:
        /// texture, path, exported flag.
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
                    Description = "Texture File Path"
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
        public override Guid ComponentGuid => new Guid("{027b6e09-76ad-4ff0-a1ac-9be8fda0337a}");

        protected override System.Drawing.Bitmap Icon => IOComponents.Properties.Resources.ExportRenderTexture_24x24;

        public Component_ExportTextureAsFile()
            : base("Export Texture", "Export Texture", "Export a texture as a .rtex file", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Any failed TryGetData ends the solve with no outputs set; after validation, the local
        /// exported holds the path that counts as the result, or null, and all three outputs are
        /// derived from it.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // A single running index picks each input name in turn, so reordering the inputs array
            // without reordering these calls reads the wrong parameter.
            int index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out string filePath)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? embed)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? overwrite)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? export)) { return; }

            if (String.IsNullOrWhiteSpace(filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid file path.");
                return;
            }

            // Path.GetExtension includes the dot and the comparison ignores case, so "a.RTEX"
            // passes while "a.rtex.bak" or a path with no extension is rejected.
            if (!String.Equals(Path.GetExtension(filePath), ".rtex", StringComparison.OrdinalIgnoreCase))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not using an .RTEX file extension.");
                return;
            }

            string exported = null;
            // With no Export value the button's Pressed state decides; the cast requires that
            // CreateAttributes installed CustomAttributes.
            export = export ?? ((CustomAttributes)this.Attributes).Pressed;
            if (export.HasValue && export.Value && !(texture is null))
            {
                var destinationFilePath = new System.IO.FileInfo(filePath);
                // An existing file without Overwrite only warns and leaves exported null; the
                // read-only check is reached only when overwriting is allowed or the file is
                // absent.
                if (!overwrite.GetValueOrDefault() && destinationFilePath.Exists)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{filePath}' already exists");
                }
                else if (destinationFilePath.Exists && destinationFilePath.IsReadOnly)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File {filePath} is marked a read-only.");
                }
                else
                {
                    // A null or false Embed gives NeverEmbed, so support files are embedded only
                    // when Embed is explicitly true.
                    var choice = embed.GetValueOrDefault()
                        ? Rhino.Render.RenderContent.EmbedFilesChoice.AlwaysEmbed
                        : Rhino.Render.RenderContent.EmbedFilesChoice.NeverEmbed;

                    // Only a true return from SaveToFile sets exported; a false return reports an
                    // error and the outputs stay empty.
                    if (texture.AsRenderTexture().SaveToFile(filePath, choice))
                    {
                        exported = filePath;
                    }
                    else
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' could not be saved.");
                    }
                }
            }
            else if (System.IO.File.Exists(filePath))
            {
                // Not exporting, a file already on disk is reported as the path, so with Export
                // false and "x.rtex" present the outputs are the texture, "x.rtex" and false.
                exported = filePath;
            }

            index = 0;
            TrySetData(DA, outputs[index++].Param.Name, () => exported == null ? null : texture);
            TrySetData(DA, outputs[index++].Param.Name, () => exported);
            // True only when this solve was an export request that produced a file; a pre-existing
            // file alone yields false.
            TrySetData(DA, outputs[index++].Param.Name, () => exported != null && export.GetValueOrDefault());
        }

        public override void CreateAttributes()
        {
            // Must install CustomAttributes, because SolveInstance casts Attributes to this type
            // to read Pressed.
            m_attributes = new CustomAttributes(this);
        }
    }
}
