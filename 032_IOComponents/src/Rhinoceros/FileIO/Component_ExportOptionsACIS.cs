/*
 * Builds ACIS SAT write options from one optional integer schema input and sends them out wrapped
 * as ModelExportOptions. The schema input holds a FileSatWriteOptions.SatTypes member cast to int.
 * VariableParameterMaintenance labels the SatTypes members offered as named values. SolveInstance
 * reads the same input back as a nullable SatTypes, rejects undefined numbers, substitutes Default
 * for null, and bounds the result before setting FileSatWriteOptions.Type.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using IOComponents.Rhinoceros.FileIO.Params;
using Rhino.FileIO;
using System;
using System.Drawing;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ExportOptionsACIS : ZuiComponent
    {
        /// <summary>
        /// The schema input has no default value, so when it is left empty SolveInstance uses
        /// SatTypes.Default.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_Integer
            {
                Name = "Schema",
                NickName = "S",
                Description = "The file schema.",
                Optional = true
            })
        };

        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelExportOptions
            {
                Name = "Options",
                NickName = "O",
                Description = "The export options"
            })
        };

        /// <inheritdoc />
        public override Guid ComponentGuid { get; } = new Guid("{70E0E289-5C9A-4255-8620-E173876F3833}");

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        /// <inheritdoc />
        protected override Bitmap Icon => Resources.ExportOptions_24x24;

        public Component_ExportOptionsACIS()
          : base("Export Options ACIS", "EO-ACIS", "Construct an ACIS export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        {
        }

        /// <summary>
        /// These properties hand the shared static definitions to ZuiComponent.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc />
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // Schema
            var idxSchema = Params.IndexOfInputParam("Schema");
            // The named values are rebuilt only when an input named Schema exists and is a
            // Param_Integer.
            if (idxSchema >= 0)
            {
                if (Params.Input[idxSchema] is Param_Integer paramSchema)
                {
                    // Clearing first means repeated maintenance calls do not duplicate the ten
                    // schema entries. Each value is the SatTypes member cast to int.
                    paramSchema.ClearNamedValues();
                    paramSchema.AddNamedValue("Default", (int) FileSatWriteOptions.SatTypes.Default);
                    paramSchema.AddNamedValue("ACIS 4.0", (int) FileSatWriteOptions.SatTypes.Acis4);
                    paramSchema.AddNamedValue("ACIS 3.0", (int) FileSatWriteOptions.SatTypes.Acis3);
                    paramSchema.AddNamedValue("ACIS 2.0", (int) FileSatWriteOptions.SatTypes.Acis2);
                    paramSchema.AddNamedValue("ACIS 1.5", (int) FileSatWriteOptions.SatTypes.Acis1);
                    paramSchema.AddNamedValue("AutoCAD", (int) FileSatWriteOptions.SatTypes.AutoCad);
                    paramSchema.AddNamedValue("Mechanical Desktop", (int) FileSatWriteOptions.SatTypes.MechDesk);
                    paramSchema.AddNamedValue("Inventor", (int) FileSatWriteOptions.SatTypes.InventorV3);
                    paramSchema.AddNamedValue("SolidWorks", (int) FileSatWriteOptions.SatTypes.SolidWorks);
                    paramSchema.AddNamedValue("SolidEdge", (int) FileSatWriteOptions.SatTypes.SolidEdge);
                }
            }
        }

        /// <inheritdoc />
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // A failed read ends the solve with no output.
            if (!TryGetData(DA, "Schema", out FileSatWriteOptions.SatTypes? schema)) return;
            // An integer matching no SatTypes member raises an error and leaves the output unset.
            // A null schema passes this check and becomes SatTypes.Default. The initializer then
            // bounds the int to 0..9 and casts it back to SatTypes for FileSatWriteOptions.Type.
            if (schema.HasValue && !Enum.IsDefined(typeof(FileSatWriteOptions.SatTypes), schema)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid schema."); return; }

            // Check inputs
            var options = new FileSatWriteOptions
            {
                Type = (FileSatWriteOptions.SatTypes) Math.Max(0, Math.Min((int) (schema ?? FileSatWriteOptions.SatTypes.Default), 9))
            };

            // Spawn data
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
    }
}
