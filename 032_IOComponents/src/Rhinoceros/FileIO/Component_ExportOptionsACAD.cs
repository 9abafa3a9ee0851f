/*
 * Builds AutoCAD DWG write options from ten optional inputs and sends them out wrapped as
 * ModelExportOptions. Most inputs are integers that hold a Rhino.FileIO.FileDwgWriteOptions enum
 * member cast to int. VariableParameterMaintenance attaches readable named values to each of those
 * integer inputs. SolveInstance reads the same inputs back as nullable enums, rejects an undefined
 * version, puts in fixed values for anything null, and bounds the version to 2000..2018. Input
 * names are the link between maintenance and solving, so a name has to match in the definitions,
 * in the lookups and in the reads.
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
    public class Component_ExportOptionsACAD : ZuiComponent
    {
        /// <summary>
        /// There are ten inputs in all: version, color method, a print-color switch and seven
        /// replacement modes for each kind of geometry. Each integer default is an enum member cast
        /// to int, so SolveInstance can read it back as that enum. Version has no default, and an
        /// empty version ends up as Acad2018 in SolveInstance.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_Integer
            {
                Name = "Version",
                NickName = "V",
                Description = "The file version.",
                Optional = true
            }),
            new ParamDefinition(new Param_Integer
            {
                Name = "Colors As",
                NickName = "Ca",
                Description = "Color type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ColorMethodType.RGB)),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Print Colors",
                NickName = "Pc",
                Description = "Export print colors.",
                Optional = true
            }.SetDefaultValue(false)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Lines As",
                NickName = "La",
                Description = "Lines replacement type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ExportLineMode.Lines)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Arcs As",
                NickName = "Aa",
                Description = "Arcs replacement type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ExportArcMode.Arcs)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Polylines As",
                NickName = "PLa",
                Description = "Polylines replacement type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ExportPolylineMode.Polylines)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Splines As",
                NickName = "Sa",
                Description = "Splines replacement type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ExportSplineMode.Splines)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Polycurves As",
                NickName = "PCa",
                Description = "Polycurves replacement type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ExportPolycurveMode.Polylines)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Surfaces As",
                NickName = "Sa",
                Description = "Surfaces replacement type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ExportSurfaceMode.Solids)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Meshes As",
                NickName = "Ma",
                Description = "Meshes replacement type.",
                Optional = true
            }.SetDefaultValue((int) FileDwgWriteOptions.ExportMeshMode.Meshes))
        };

        /// <summary>
        /// The single output carries the FileDwgWriteOptions after it has been converted by
        /// ModelExportOptions.Cast.
        /// </summary>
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
        public override Guid ComponentGuid { get; } = new Guid("{C2F0607A-B6EA-4037-9A36-64EE8956415F}");

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        /// <inheritdoc />
        protected override Bitmap Icon => Resources.ExportOptions_24x24;

        public Component_ExportOptionsACAD()
          : base("Export Options AutoCAD", "EO-ACAD", "Construct an AutoCAD export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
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
            // The base maintenance runs first. After that, each integer input that is present gets
            // its list of named values rebuilt.
            base.VariableParameterMaintenance();

            // Version
            var idxVersion = Params.IndexOfInputParam("Version");
            // Every block below looks its input up by name, so a missing input is skipped rather
            // than indexed at -1.
            if (idxVersion >= 0)
            {
                // The type test also skips the input if it is not a Param_Integer, because only
                // that type receives named values here.
                if (Params.Input[idxVersion] is Param_Integer paramVersion)
                {
                    // The list is cleared before adding, so repeated maintenance calls do not
                    // duplicate entries. Versions are listed newest first, and each value is the
                    // AutocadVersion member cast to int.
                    paramVersion.ClearNamedValues();
                    paramVersion.AddNamedValue("AutoCAD 2018", (int) FileDwgWriteOptions.AutocadVersion.Acad2018);
                    paramVersion.AddNamedValue("AutoCAD 2013", (int) FileDwgWriteOptions.AutocadVersion.Acad2013);
                    paramVersion.AddNamedValue("AutoCAD 2010", (int) FileDwgWriteOptions.AutocadVersion.Acad2010);
                    paramVersion.AddNamedValue("AutoCAD 2007", (int) FileDwgWriteOptions.AutocadVersion.Acad2007);
                    paramVersion.AddNamedValue("AutoCAD 2004", (int) FileDwgWriteOptions.AutocadVersion.Acad2004);
                    paramVersion.AddNamedValue("AutoCAD 2000", (int) FileDwgWriteOptions.AutocadVersion.Acad2000);
                }
            }

            // Colors As
            var idxColorsAs = Params.IndexOfInputParam("Colors As");
            // Colors As offers two choices, color index or RGB. Its default, set in the
            // definitions, is RGB.
            if (idxColorsAs >= 0)
            {
                if (Params.Input[idxColorsAs] is Param_Integer param)
                {
                    // Each label's value is the ColorMethodType member cast to int. SolveInstance
                    // casts the stored int back to that enum.
                    param.ClearNamedValues();
                    param.AddNamedValue("As Color Index", (int) FileDwgWriteOptions.ColorMethodType.ColorIndex);
                    param.AddNamedValue("As RGB", (int) FileDwgWriteOptions.ColorMethodType.RGB);
                }
            }

            // Lines As
            var idxLinesAs = Params.IndexOfInputParam("Lines As");
            // Lines can be written as lines, polylines, 3D polylines or splines. These four
            // ExportLineMode members are the choices offered.
            if (idxLinesAs >= 0)
            {
                if (Params.Input[idxLinesAs] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("As Lines", (int) FileDwgWriteOptions.ExportLineMode.Lines);
                    param.AddNamedValue("As Polylines", (int) FileDwgWriteOptions.ExportLineMode.Polylines);
                    param.AddNamedValue("As 3D Polylines", (int) FileDwgWriteOptions.ExportLineMode.Polylines3d);
                    param.AddNamedValue("As Splines", (int) FileDwgWriteOptions.ExportLineMode.Splines);
                }
            }

            // Arcs As
            var idxArcsAs = Params.IndexOfInputParam("Arcs As");
            // Arcs have six choices, including polybulges. These map onto ExportArcMode members.
            if (idxArcsAs >= 0)
            {
                if (Params.Input[idxArcsAs] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("As Lines", (int) FileDwgWriteOptions.ExportArcMode.Lines);
                    param.AddNamedValue("As Arcs", (int) FileDwgWriteOptions.ExportArcMode.Arcs);
                    param.AddNamedValue("As Polybulges", (int) FileDwgWriteOptions.ExportArcMode.Polybulges);
                    param.AddNamedValue("As Polylines", (int) FileDwgWriteOptions.ExportArcMode.Polylines);
                    param.AddNamedValue("As Splines", (int) FileDwgWriteOptions.ExportArcMode.Splines);
                    param.AddNamedValue("As 3D Polylines", (int) FileDwgWriteOptions.ExportArcMode.Polylines3d);
                }
            }

            // Polylines As
            var idxPolylinesAs = Params.IndexOfInputParam("Polylines As");
            // Polylines have four choices, which map onto ExportPolylineMode members.
            if (idxPolylinesAs >= 0)
            {
                if (Params.Input[idxPolylinesAs] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("As Lines", (int) FileDwgWriteOptions.ExportPolylineMode.Lines);
                    param.AddNamedValue("As Polylines", (int) FileDwgWriteOptions.ExportPolylineMode.Polylines);
                    param.AddNamedValue("As Splines", (int) FileDwgWriteOptions.ExportPolylineMode.Splines);
                    param.AddNamedValue("As 3D Polylines", (int) FileDwgWriteOptions.ExportPolylineMode.Polylines3d);
                }
            }

            // Splines As
            var idxSplinesAs = Params.IndexOfInputParam("Splines As");
            // Splines have four choices, which map onto ExportSplineMode members.
            if (idxSplinesAs >= 0)
            {
                if (Params.Input[idxSplinesAs] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("As Lines", (int) FileDwgWriteOptions.ExportSplineMode.Lines);
                    param.AddNamedValue("As Polylines", (int) FileDwgWriteOptions.ExportSplineMode.Polylines);
                    param.AddNamedValue("As Splines", (int) FileDwgWriteOptions.ExportSplineMode.Splines);
                    param.AddNamedValue("As 3D Polylines", (int) FileDwgWriteOptions.ExportSplineMode.Polylines3d);
                }
            }

            // Polycurves As
            var idxPolycurvesAs = Params.IndexOfInputParam("Polycurves As");
            // Polycurves have five choices. These map onto ExportPolycurveMode members.
            if (idxPolycurvesAs >= 0)
            {
                if (Params.Input[idxPolycurvesAs] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    // On this input the label "As Lines" stores the ExactLines member rather than
                    // a member named Lines.
                    param.AddNamedValue("As Lines", (int) FileDwgWriteOptions.ExportPolycurveMode.ExactLines);
                    param.AddNamedValue("As Polybulges", (int) FileDwgWriteOptions.ExportPolycurveMode.Polybulges);
                    param.AddNamedValue("As Polylines", (int) FileDwgWriteOptions.ExportPolycurveMode.Polylines);
                    param.AddNamedValue("As Splines", (int) FileDwgWriteOptions.ExportPolycurveMode.Splines);
                    param.AddNamedValue("As 3D Polylines", (int) FileDwgWriteOptions.ExportPolycurveMode.Polylines3d);
                }
            }


            // Surfaces As
            var idxSurfacesAs = Params.IndexOfInputParam("Surfaces As");
            // Surfaces can be written as solids, curves or meshes.
            if (idxSurfacesAs >= 0)
            {
                if (Params.Input[idxSurfacesAs] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("As Solids", (int) FileDwgWriteOptions.ExportSurfaceMode.Solids);
                    param.AddNamedValue("As Curves", (int) FileDwgWriteOptions.ExportSurfaceMode.Curves);
                    // The label "As Meshes" stores the Mesh member of ExportSurfaceMode.
                    param.AddNamedValue("As Meshes", (int) FileDwgWriteOptions.ExportSurfaceMode.Mesh);
                }
            }

            // Meshes As
            var idxMeshesAs = Params.IndexOfInputParam("Meshes As");
            // Meshes can be written either as meshes or as 3D faces.
            if (idxMeshesAs >= 0)
            {
                if (Params.Input[idxMeshesAs] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("As Meshes", (int) FileDwgWriteOptions.ExportMeshMode.Meshes);
                    param.AddNamedValue("As 3D Faces", (int) FileDwgWriteOptions.ExportMeshMode.Faces);
                }
            }
        }

        /// <inheritdoc />
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Each read returns early when TryGetData fails, leaving the output unset. The integer
            // inputs are read directly as nullable enums, and a null result takes a fixed value in
            // the options initializer.
            if (!TryGetData(DA, "Version", out FileDwgWriteOptions.AutocadVersion? version)) return;
            if (!TryGetData(DA, "Colors As", out FileDwgWriteOptions.ColorMethodType? colorsAs)) return;
            // Print Colors is read as a nullable bool. In the initializer, printColors ?? false is
            // evaluated before the conditional. So true selects UseColorType.PrintColor, while
            // false or null selects Standard.
            if (!TryGetData(DA, "Print Colors", out bool? printColors)) return;
            if (!TryGetData(DA, "Lines As", out FileDwgWriteOptions.ExportLineMode? linesAs)) return;
            if (!TryGetData(DA, "Arcs As", out FileDwgWriteOptions.ExportArcMode? arcsAs)) return;
            if (!TryGetData(DA, "Polylines As", out FileDwgWriteOptions.ExportPolylineMode? polylinesAs)) return;
            if (!TryGetData(DA, "Splines As", out FileDwgWriteOptions.ExportSplineMode? splinesAs)) return;
            if (!TryGetData(DA, "Polycurves As", out FileDwgWriteOptions.ExportPolycurveMode? polycurvesAs)) return;
            if (!TryGetData(DA, "Surfaces As", out FileDwgWriteOptions.ExportSurfaceMode? surfacesAs)) return;
            // In the initializer, null falls back to RGB for colors, Lines for lines, Arcs for
            // arcs, Splines for splines, Solids for surfaces and Meshes for meshes.
            if (!TryGetData(DA, "Meshes As", out FileDwgWriteOptions.ExportMeshMode? meshesAs)) return;
            // An integer that is not an AutocadVersion member raises an error and stops the solve.
            // A null version passes this check and becomes Acad2018. The initializer then casts
            // the version to int, bounds it to 2000..2018 and casts it back to AutocadVersion.
            if (version.HasValue && !Enum.IsDefined(typeof(FileDwgWriteOptions.AutocadVersion), version)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid version."); return; }

            // Check inputs
            var options = new FileDwgWriteOptions
            {
                Version = (FileDwgWriteOptions.AutocadVersion) Math.Max(2000, Math.Min((int) (version ?? FileDwgWriteOptions.AutocadVersion.Acad2018), 2018)),
                ColorMethod = colorsAs ?? FileDwgWriteOptions.ColorMethodType.RGB,
                UseColor = printColors ?? false ? FileDwgWriteOptions.UseColorType.PrintColor : FileDwgWriteOptions.UseColorType.Standard,
                ExportLinesAs = linesAs ?? FileDwgWriteOptions.ExportLineMode.Lines,
                ExportArcsAs = arcsAs ?? FileDwgWriteOptions.ExportArcMode.Arcs,
                ExportPolylinesAs = polylinesAs ?? FileDwgWriteOptions.ExportPolylineMode.Polylines3d,
                ExportSplinesAs = splinesAs ?? FileDwgWriteOptions.ExportSplineMode.Splines,
                ExportPolycurvesAs = polycurvesAs ?? FileDwgWriteOptions.ExportPolycurveMode.Splines,
                ExportSurfacesAs = surfacesAs ?? FileDwgWriteOptions.ExportSurfaceMode.Solids,
                ExportMeshesAs = meshesAs ?? FileDwgWriteOptions.ExportMeshMode.Meshes
            };

            // Spawn data
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
    }
}
