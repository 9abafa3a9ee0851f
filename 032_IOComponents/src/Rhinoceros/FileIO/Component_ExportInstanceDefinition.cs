/*
 * Writes a block definition to a file whose format is chosen from the path's extension and the
 * optional export options, then passes the block on together with the written path and a success
 * flag. SolveInstance reads the inputs in their declared order, qualifies the path, picks an
 * exporter, and writes only when the Export input is true, or, when that input yields null, when
 * the canvas button is pressed. Without an export request it still reports the path if a file
 * already exists there. SolveInstance reads the button state through Attributes, so it relies on
 * CreateAttributes having installed CustomAttributes.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using IOComponents.Rhinoceros.FileIO.Params;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ExportInstanceDefinition : ZuiComponent
    {
        #region advanced properties

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{72030d3d-12fc-4f1f-8565-c924781eef67}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("ExportInstanceDefinition");

        #endregion


        #region advanced variables

        /// <summary>
        /// SolveInstance walks this array with a running index, and each call expects a fixed value
        /// type, so reordering entries makes the reads mismatch.
        /// </summary>
        private readonly static ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelInstanceDefinition
            {
                Name =  "Block Definition",
                NickName = "Bd",
                Description = "Block Definition"
            }),
            new ParamDefinition(new Param_FilePath
            {
                Name = "File Path",
                NickName = "F",
                Description = "Location to save the block definition as a file.",
                FileFilter = ModelExporter.FileFilters
            }),
            new ParamDefinition(new Param_ModelExportOptions
            {
                Name = "Options",
                NickName = "O",
                Description = "Export options.",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name =  "Overwrite",
                    NickName = "O",
                    Description = "Overwrite Existing File"
                }.SetDefaultValue(false), ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name =  "Export",
                    NickName = "E",
                    Description = "Export"
                }.SetDefaultValue(false), ParamRelevance.Secondary
            )
        };

        /// <summary>
        /// Written by the same index walk, in this order: block, path, exported flag.
        /// </summary>
        private readonly static ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelInstanceDefinition
            {
                Name =  "Block Definition",
                NickName = "Bd",
                Description = "Block Definition"
            }),
            new ParamDefinition(new Param_String
            {
                Name = "File Path",
                NickName = "F",
                Description = "Exported file path"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Exported",
                NickName = "E",
                Description = "Exported"
            }, ParamRelevance.Primary)
        };

        #endregion

        public Component_ExportInstanceDefinition()
          : base("Export Model Block Definition", "E-Block", "Export a block definition as a file.", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory) { }

        #region inputs/outputs

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        #endregion

        #region parameter maintenance and solving

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var index = 0;

            // Any failed read ends the solution without outputs; Options is optional, so opts can
            // be null and is passed to the exporter lookup as is.
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelInstanceDefinition block)) { return; }

            if (!TryGetData(DA, inputs[index++].Param.Name, out string filePath)) { return; }

            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelExportOptions opts)) { return; }

            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? overwrite)) { return; }

            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? export)) { return; }

            // The path is rewritten in place to its fully qualified form; a path that can't be
            // qualified stops here with an error.
            if (!GH_FilePathUtils.TryGetFullyQualifiedPath(ref filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid absolute file path.");
                return;
            }

            var extension = System.IO.Path.GetExtension(filePath);

            // The extension includes the leading dot, e.g. 'C:\out\part.dwg' gives '.dwg'; the
            // error text differs depending on whether options narrowed the choice.
            if (!ModelExporter.TryGetExporter(extension, opts, out var exporter))
            {
                if (opts != null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{extension}' file extension is not supported for the provided options.");
                }
                else
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{extension}' file extension is not supported.");
                }

                return;
            }

            var exportedFile = default(string);

            // A null Export value falls back to the button's pressed state, which is the only
            // trigger when the Export input is absent.
            export ??= (Attributes as CustomAttributes).Pressed;

            if (export == true)
            {
                var fileInfo = new System.IO.FileInfo(filePath);

                // A null Overwrite counts as false, so an existing file is only replaced when
                // Overwrite is explicitly true; a read-only file is refused even then.
                if (overwrite != true && fileInfo.Exists)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{filePath}' already exists");
                }
                else if (fileInfo.Exists && fileInfo.IsReadOnly)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File {filePath} is marked a read-only.");
                }
                else if (exporter.Export(block, filePath, this))
                {
                    exportedFile = filePath;
                }
            }
            else if (System.IO.File.Exists(filePath))
            {
                exportedFile = filePath;
            }

            index = 0;

            TrySetData(DA, outputs[index++].Param.Name, () => block);
            TrySetData(DA, outputs[index++].Param.Name, () => exportedFile);
            // True only when this solution wrote the file; a path reported from an existing file
            // gives false.
            TrySetData(DA, outputs[index++].Param.Name, () => exportedFile != null && export == true);
        }

        public override void CreateAttributes()
        {
            m_attributes = new CustomAttributes(this);
        }

        #endregion

        #region custom action button

        private class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner) { }

            protected override string DisplayText => "Export";

            /// <summary>
            /// The button is drawn only when the Export input is not on the component, so the two
            /// triggers never appear together.
            /// </summary>
            protected override bool Visible => Owner.Params.IndexOfInputParam("Export") < 0;
        }

        #endregion
    }
}
