/*
 * Exports a model render material to an .rmtl file, optionally embedding support files such as
 * bitmap textures. SolveInstance reads the five inputs in the order of the static inputs array and
 * rejects blank paths or a wrong extension. It writes only when the Export input is true, or when
 * that input gives no value and the Export button is pressed. The button comes from
 * CustomAttributes and appears only when no "Export" input parameter is present. Outputs carry the
 * material, the path and an exported flag, and all three are keyed on whether a path ended up in
 * exported.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino.Render;
using System;
using System.Drawing;
using System.IO;
namespace IOComponents.Rhinoceros.Render
{
    public class Component_ExportRenderMaterial : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position with a matching type, so reordering entries means
        /// changing the reads too. Each Name is also the lookup key passed to TryGetData.
        /// </summary>
        static ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial
            {
                Name = "Material",
                NickName = "M",
                Description = "The Rhino model material."
            }),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Embed",
                NickName = "E",
                Description = "Embed support files such as bitmap textures",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_FilePath
            {
                Name = "File Path",
                NickName = "F",
                Description = "Location to save the material file.",
                FileFilter = "All supported formats (*.rmtl)|*.rmtl;|Rhino material files (*.rmtl)|*.rmtl|All files (*.*)|*.*"
            }),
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
        /// Written by position in SolveInstance, in the same order as declared here.
        /// </summary>
        static ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderMaterial
            {
                Name = "Material",
                NickName = "M",
                Description = "The Rhino model material."
            }),
            new ParamDefinition(new Param_String
            {
                Name = "File Path",
                NickName = "F",
                Description = "Material File Path"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Exported",
                NickName = "E",
                Description = "Exported"
            }, ParamRelevance.Primary)
        };

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{A3688F05-3107-473D-99CB-E77C75A54F73}");

        protected override Bitmap Icon => Resources.ExportRenderMaterial_24x24;

        public Component_ExportRenderMaterial() : base("Export Material", "E-Material", "Export a material as a .rmtl file", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Each read stops the solve when TryGetData returns false. The running index ties each
            // call to its entry in inputs.
            int index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderMaterial material)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? embed)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string filePath)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? overwrite)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? export)) return;

            if (string.IsNullOrWhiteSpace(filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid file path.");
                return;
            }
            // The comparison is exact string equality, so "mat.RMTL" gives ".RMTL" and is
            // rejected.
            if (Path.GetExtension(filePath) != ".rmtl")
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not using an .RMTL file extension.");
                return;
            }

            // Stays null unless a file was written in this solve or already exists at the path. A
            // null value blanks the Material and File Path outputs and makes Exported false.
            string exported = null;

            // A null Export input falls back to the button state. The cast relies on
            // CreateAttributes having installed CustomAttributes.
            export = export ?? (this.Attributes as CustomAttributes).Pressed;
            if (export == true && material != null)
            {
                var fileInfo = new FileInfo(filePath);
                // If the file exists and Overwrite is false or null, only a warning is raised and
                // exported stays null. The File.Exists branch below is not reached in that case.
                if (overwrite != true && fileInfo.Exists)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{filePath}' already exists");
                }
                else if (fileInfo.Exists && fileInfo.IsReadOnly)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File {filePath} is marked as read-only.");
                }
                else if (!material.AsRenderMaterial().SaveToFile(filePath, embed == true ? RenderContent.EmbedFilesChoice.AlwaysEmbed : RenderContent.EmbedFilesChoice.NeverEmbed))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' could not be saved.");
                }
                else
                {
                    exported = filePath;
                }
            }
            else if (File.Exists(filePath))
            {
                exported = filePath;
            }

            index = 0;
            TrySetData(DA, outputs[index++].Param.Name, () => exported == null ? null : material);
            TrySetData(DA, outputs[index++].Param.Name, () => exported);
            // True only when export was requested and a path was recorded.
            TrySetData(DA, outputs[index++].Param.Name, () => exported != null && export == true);
        }

        public override void CreateAttributes()
        {
            // Supplies the Export button whose Pressed state SolveInstance reads.
            m_attributes = new CustomAttributes(this);
        }

        class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner)
            {
            }

            protected override string DisplayText => "Export";
            /// <summary>
            /// Hides the button while an input named "Export" is present, so the button and the
            /// input never both drive the export.
            /// </summary>
            protected override bool Visible => Owner.Params.IndexOfInputParam("Export") < 0;
        }
    }
}
