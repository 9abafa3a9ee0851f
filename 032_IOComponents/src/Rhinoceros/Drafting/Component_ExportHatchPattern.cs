/*
 * Writes a list of model hatch patterns to a pattern file when exporting is requested, either
 * through the Export input or, when that input is absent, through a button drawn on the component.
 * SolveInstance reads the four inputs in the order they are declared. It turns the path into a
 * fully qualified one, checks whether the file exists and whether it is read-only, and then
 * converts and writes the patterns. The outputs carry the file path and the patterns only when a
 * file was written or already exists at that path. The button's pressed state is shared through
 * the CustomAttributes instance that CreateAttributes installs.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino.DocObjects;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;

namespace IOComponents.Rhinoceros.Drafting
{
    public class Component_ExportHatchPattern : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these inputs by position with a running index, so changing their
        /// order here changes which value lands in which variable.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_FilePath()
            {
                Name = "File Path",
                NickName = "F",
                Description = "Location to save the hatch pattern as a Rhino (*.pat) file.",
                FileFilter = "Hatch Pattern Files (*.pat)|*.pat"
            }),
            new ParamDefinition(new Param_ModelHatchPattern()
            {
                Name = "Hatch Patterns",
                NickName = "Hp",
                Description = "Hatch pattern list to export",
                Access = GH_ParamAccess.list
            }),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Overwrite",
                NickName = "O",
                Description = "Overwrite Existing File"
            }.SetDefaultValue(false), ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Export",
                NickName = "E",
                Description = "Export"
            }.SetDefaultValue(false), ParamRelevance.Secondary)
        };

        /// <summary>
        /// Outputs are also set by position, so this order must match the three TrySetData calls at
        /// the end of SolveInstance.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_FilePath()
            {
                Name = "File Path",
                NickName = "F",
                Description = "Hatch Pattern file path"
            }),
            new ParamDefinition(new Param_ModelHatchPattern()
            {
                Name = "Hatch Patterns",
                NickName = "Hp",
                Description = "List of exported hatch patterns",
                Access = GH_ParamAccess.list
            }),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Exported",
                NickName = "E",
                Description = "Exported"
            }, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;
        /// <summary>
        /// Grasshopper uses this identifier to find the component type when a saved definition is
        /// opened, so it must stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{C20ABB6A-C8DA-48AE-9ED8-285BC09E00FF}");
        protected override System.Drawing.Bitmap Icon => IOComponents.Properties.Resources.ExportHatchPattern_24x24;

        public Component_ExportHatchPattern()
         : base("Export Hatch Pattern", "E-Hatch", "Export hatch patterns to a file.", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int i = 0;
            // If any input cannot be read, the method returns before any output is assigned.
            if (!TryGetData<string>(DA, inputs[i++].Param.Name, out var path) ||
                !TryGetDataList<ModelHatchPattern>(DA, inputs[i++].Param.Name, out var patterns) ||
                !TryGetData<bool>(DA, inputs[i++].Param.Name, out var overwrite) ||
                !TryGetData<bool>(DA, inputs[i++].Param.Name, out var export))
                return;


            // The path is passed by reference and replaced with its fully qualified form, which
            // FileInfo and the extension check then use.
            if (!GH_FilePathUtils.TryGetFullyQualifiedPath(ref path))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' is not a valid file path.");
                return;
            }

            string exported = null;
            // When the Export input gives no value, the pressed state of the on-canvas button
            // decides whether to write.
            export = export ?? (Attributes as CustomAttributes).Pressed;
            try
            {
                FileInfo file = new FileInfo(path);
                if (export.HasValue && export.Value)
                {
                    // With Overwrite unset or false, an existing file is left alone and only a
                    // warning is raised, so exported stays null and the outputs stay empty.
                    if (!overwrite.GetValueOrDefault() && file.Exists) //Overwrite existing = false
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{path}' already exists");
                    else if (file.Exists && file.IsReadOnly)
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File {path} is marked as read-only.");
                    else
                    {
                        // OfType drops null items from the list, and the conversion runs lazily
                        // while WriteToFile enumerates the sequence.
                        var patternlist = patterns.OfType<ModelHatchPattern>().Select(x => x.ToHatchPattern(null, OnPingDocument()?.RhinoDocument));
                        if (!HatchPattern.WriteToFile(path, patternlist))
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' could not be saved.");
                        else
                            exported = path;
                    }
                }
                else if (File.Exists(path))
                        exported = path;

                // The extension check runs only when a path will be output, and a mismatch only
                // warns without blocking the write.
                if (exported != null && !string.Equals(Path.GetExtension(path), ".pat", StringComparison.OrdinalIgnoreCase))
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{path}' has not a standard extension.");
            }
            catch (Exception ex)
            {
                // Any exception from file access or writing becomes an error, and exported stays
                // null, so the outputs below are still set but empty.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message);
            }

            i = 0;
            TrySetData(DA, outputs[i++].Param.Name, () => exported);
            // The input patterns are passed through only when there is a file path to output.
            TrySetDataList(DA, outputs[i++].Param.Name, () => exported != null ? patterns : null);
            // This is true only when the file was actually written in this solution, not when an
            // existing file was merely found.
            TrySetData(DA, outputs[i++].Param.Name, () => exported != null && (export.Value));
        }

        public override void CreateAttributes()
        {
            m_attributes = new CustomAttributes(this);
        }

        /// <summary>
        /// Adds an "Export" button to the component, shown only while the component has no input
        /// parameter named "Export".
        /// </summary>
        private class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner)
            {
            }

            protected override string DisplayText => "Export";
            protected override bool Visible => Owner.Params.IndexOfInputParam("Export") < 0;
        }
    }
}
