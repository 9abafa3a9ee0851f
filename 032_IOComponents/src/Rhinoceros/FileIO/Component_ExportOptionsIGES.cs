/*
 * Builds a set of IGES export options from seventeen optional inputs and emits it as a single
 * model-export-options value. The static inputs and outputs arrays define the parameters.
 * VariableParameterMaintenance attaches labelled integer values to the enum-backed inputs.
 * SolveInstance reads every input by its Name string, rejects an undefined version, fills a
 * FileIgsWriteOptions with fallbacks for empty inputs, and casts it into the Options output. The
 * Name strings are the only link between the arrays, the maintenance blocks and the reads, so a
 * rename must be made in all three places.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using IOComponents.Properties;
using IOComponents.Rhinoceros.FileIO.Params;
using Rhino.FileIO;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.FileIO
{
    /// <summary>
    /// Grasshopper component whose parameter layout comes from the static inputs and outputs arrays
    /// returned by the Inputs and Outputs overrides, rather than from registration code in this
    /// class.
    /// </summary>
    [Version("9.0.25284.12001", GH_Exposure.hidden)]
    public class Component_ExportOptionsIGES : ZuiComponent
    {
        // In order to improve Inputs/Outputs management, these arrays will hold the parameters of each type, with their indices
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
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
                Name = "Encoding",
                NickName = "Te",
                Description = "Text encoding.",

                Optional = true
            }.SetDefaultValue(FileIgsWriteOptions.IgesStringTypeMode.Unicode)),
            new ParamDefinition(new Param_Integer
            {
                Name = "End Of Line",
                NickName = "Eol",
                Description = "End of line encoding.",

                Optional = true
            }.SetDefaultValue(FileIgsWriteOptions.EolMode.Windows)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Points As",
                NickName = "Pa",
                Description = "Export points as",

                Optional = true
            }.SetDefaultValue(FileIgsWriteOptions.PointObjectsMode.AsPoints)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Polycurves As",
                NickName = "Pca",
                Description = "Export polycurves as",

                Optional = true
            }.SetDefaultValue(default(int))),
            new ParamDefinition(new Param_Integer
            {
                Name = "Max Curve Degree",
                NickName = "Mcd",
                Description = "Maximum curve degree",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Simplify Curves",
                NickName = "Sc",
                Description = "Export lines and arcs when possible",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Fit Rational Curves",
                NickName = "Frc",
                Description = "Export rational curves fit",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Clamp Curve Knots",
                NickName = "Cck",
                Description = "Clamp curve end knots",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Surfaces As",
                NickName = "Sa",
                Description = "Export surfaces as",

                Optional = true
            }.SetDefaultValue(FileIgsWriteOptions.SurfacesMode.As143)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Max Surface Degree",
                NickName = "Msd",
                Description = "Maximum surface degree",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Simplify Surface",
                NickName = "Ss",
                Description = "Export ruled and revolution surfaces when possible",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Fit Rational Surfaces",
                NickName = "Frs",
                Description = "Export rational surfaces fit",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Clamp Surface Knots",
                NickName = "Csk",
                Description = "Clamp surface end knots",

                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Polysurfaces As",
                NickName = "PSa",
                Description = "Export polysurfaces as",

                Optional = true
            }.SetDefaultValue(FileIgsWriteOptions.PolySurfacesMode.AsSurfaces)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Solids As",
                NickName = "Sa",
                Description = "Export solids as",

                Optional = true
            }.SetDefaultValue(FileIgsWriteOptions.SolidsMode.AsSurfaces)),
            new ParamDefinition(new Param_Integer
            {
                Name = "Meshes As",
                NickName = "Ma",
                Description = "Export meshes as",

                Optional = true
            }.SetDefaultValue(FileIgsWriteOptions.MeshesMode.None))
        };
        /// <summary>
        /// Single output that receives the FileIgsWriteOptions built in SolveInstance, assigned by
        /// the name "Options", which must match this definition.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelExportOptions
            {
                Name = "Options",
                NickName = "O",
                Description = "The export options"
            })
        };

        /// <inheritdoc/>
        public override Guid ComponentGuid => new Guid("{71A8CA74-2F96-4177-84E5-120F41A8D0DF}");

        /// <inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        /// <inheritdoc/>
        protected override Bitmap Icon => Resources.ExportOptions_24x24;

        /// <summary>
        /// Passes the display name, nickname, description and the category and subcategory from
        /// ModuleOptions to the base; no state of its own is set up here.
        /// </summary>
        public Component_ExportOptionsIGES() : base("Export Options IGES", "EO-IGES", "Construct an IGES export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        {
        }

        /// <summary>
        /// Component inputs.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// Component outputs.
        /// </summary>
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc/>
        public override void VariableParameterMaintenance()
        {
            // Called first, so the labelled values below are applied to whichever inputs the
            // component has once the base has finished its own maintenance.
            base.VariableParameterMaintenance();

            // Assign each enum's values to its specific named value param.
            {
                // Each block finds its input by Name; a negative index means no input with that
                // name is present, and the block is skipped.
                int indexInput = Params.IndexOfInputParam("Version");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        // Clearing before adding means each maintenance pass rebuilds the list
                        // instead of appending to labels left from an earlier call.
                        param.ClearNamedValues();
                        // Labels map to the enum members cast to int; SolveInstance reads the same
                        // input as IgeswVersionMode, so the integers chosen here round-trip to
                        // those members.
                        param.AddNamedValue("5.3", (int)FileIgsWriteOptions.IgeswVersionMode.Igesw_5_3);
                        param.AddNamedValue("5.2", (int)FileIgsWriteOptions.IgeswVersionMode.Igesw_5_2);
                    }
            }
            {
                // Same lookup-and-relabel pattern for the text encoding input; only the two listed
                // string types get labels.
                int indexInput = Params.IndexOfInputParam("Encoding");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        // The Unicode label matches the fallback SolveInstance uses when this
                        // input is empty.
                        param.AddNamedValue("Unicode", (int)FileIgsWriteOptions.IgesStringTypeMode.Unicode);
                        param.AddNamedValue("Big5", (int)FileIgsWriteOptions.IgesStringTypeMode.Big5);
                    }
            }
            {
                // Labels the three line-ending modes; the Windows entry is also the fallback
                // applied in SolveInstance.
                int indexInput = Params.IndexOfInputParam("End Of Line");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        param.AddNamedValue("Windows (CRLF)", (int)FileIgsWriteOptions.EolMode.Windows);
                        param.AddNamedValue("MacOS X, UNIX (LF)", (int)FileIgsWriteOptions.EolMode.Unix);
                        param.AddNamedValue("MacOS 9 (CR)", (int)FileIgsWriteOptions.EolMode.Macintosh);
                    }
            }
            {
                // Point export mode labels; As Points is both the first label and the fallback
                // when the input is empty.
                int indexInput = Params.IndexOfInputParam("Points As");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        param.AddNamedValue("As Points", (int)FileIgsWriteOptions.PointObjectsMode.AsPoints);
                        param.AddNamedValue("As Point Sets", (int)FileIgsWriteOptions.PointObjectsMode.AsPointSets);
                    }
            }

            {
                // Polycurve handling has no enum here, so plain integers are used and
                // SolveInstance turns them into a boolean.
                int indexInput = Params.IndexOfInputParam("Polycurves As");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        // 0 means keep composite curves, and 1 means write each as a single
                        // B-spline. SolveInstance treats any nonzero integer as the B-spline
                        // choice, so an entered 2 behaves like 1.
                        param.AddNamedValue("As Curves", 0);
                        param.AddNamedValue("As B-Splines", 1);
                    }
            }
            {
                // Curve degree limit labels; the same three MaxDegreeMode members are reused for
                // the surface degree input below.
                int indexInput = Params.IndexOfInputParam("Max Curve Degree");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        // Unlimited is the fallback SolveInstance uses for an empty curve degree
                        // input.
                        param.AddNamedValue("Unlimited", (int)FileIgsWriteOptions.MaxDegreeMode.Unlimited);
                        param.AddNamedValue("Degree 3", (int)FileIgsWriteOptions.MaxDegreeMode.Degree3);
                        param.AddNamedValue("Degree 5", (int)FileIgsWriteOptions.MaxDegreeMode.Degree5);
                    }
            }

            {
                // Surface export mode labels; As 143 is the fallback SolveInstance applies when
                // this input is empty.
                int indexInput = Params.IndexOfInputParam("Surfaces As");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        param.AddNamedValue("As 143", (int)FileIgsWriteOptions.SurfacesMode.As143);
                        param.AddNamedValue("As 144", (int)FileIgsWriteOptions.SurfacesMode.As144);
                        param.AddNamedValue("As 128", (int)FileIgsWriteOptions.SurfacesMode.As128);
                    }
            }
            {
                // Same MaxDegreeMode labels as the curve degree input, but SolveInstance falls
                // back to the enum's zero value here rather than to Unlimited.
                int indexInput = Params.IndexOfInputParam("Max Surface Degree");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        param.AddNamedValue("Unlimited", (int)FileIgsWriteOptions.MaxDegreeMode.Unlimited);
                        param.AddNamedValue("Degree 3", (int)FileIgsWriteOptions.MaxDegreeMode.Degree3);
                        param.AddNamedValue("Degree 5", (int)FileIgsWriteOptions.MaxDegreeMode.Degree5);
                    }
            }
            {
                // Polysurface mode labels; As Surfaces is the fallback used when the input is
                // empty.
                int indexInput = Params.IndexOfInputParam("Polysurfaces As");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        param.AddNamedValue("As Surfaces", (int)FileIgsWriteOptions.PolySurfacesMode.AsSurfaces);
                        param.AddNamedValue("As Groups", (int)FileIgsWriteOptions.PolySurfacesMode.AsGroups);
                    }
            }
            {
                // Solid export mode labels, covering all four SolidsMode members listed; As
                // Surfaces is the fallback.
                int indexInput = Params.IndexOfInputParam("Solids As");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        param.AddNamedValue("As Surfaces", (int)FileIgsWriteOptions.SolidsMode.AsSurfaces);
                        param.AddNamedValue("As 184", (int)FileIgsWriteOptions.SolidsMode.As184);
                        param.AddNamedValue("As Manifold BReps", (int)FileIgsWriteOptions.SolidsMode.AsManifoldBreps);
                        param.AddNamedValue("As Groups", (int)FileIgsWriteOptions.SolidsMode.AsGroups);
                    }
            }
            {
                // Mesh export mode labels; None is the fallback, so meshes are excluded unless a
                // mode is chosen.
                int indexInput = Params.IndexOfInputParam("Meshes As");
                if (indexInput >= 0)
                    if (Params.Input[indexInput] is Param_Integer param)
                    {
                        param.ClearNamedValues();
                        param.AddNamedValue("None", (int)FileIgsWriteOptions.MeshesMode.None);
                        param.AddNamedValue("Without Normals", (int)FileIgsWriteOptions.MeshesMode.WithoutNormals);
                        param.AddNamedValue("With Normals", (int)FileIgsWriteOptions.MeshesMode.WithNormals);
                    }
            }
        }

        /// <inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Collect data
            if (!TryGetData(DA, "Version", out FileIgsWriteOptions.IgeswVersionMode? igesVersion)) return;
            // Each read stops the solve at the first input for which TryGetData returns false,
            // leaving the Options output unset for that iteration. An empty optional input instead
            // yields a null nullable, which is filled in when the options object is built.
            if (!TryGetData(DA, "Encoding", out FileIgsWriteOptions.IgesStringTypeMode? stringType)) return;
            if (!TryGetData(DA, "End Of Line", out FileIgsWriteOptions.EolMode? endOfLine)) return;
            if (!TryGetData(DA, "Points As", out FileIgsWriteOptions.PointObjectsMode? pointAs)) return;
            // Read as a plain int rather than an enum, because the polycurve choice is reduced to
            // a boolean further down.
            if (!TryGetData(DA, "Polycurves As", out int? polycurvesAs)) return;
            // Integer inputs are requested directly as enum nullables; apart from the version,
            // none of these is checked against its enum before being assigned.
            if (!TryGetData(DA, "Max Curve Degree", out FileIgsWriteOptions.MaxDegreeMode? maxCurveDegree)) return;
            // An empty boolean input becomes false through GetValueOrDefault below, so
            // simplifying, fitting and clamping are all off unless set.
            if (!TryGetData(DA, "Simplify Curves", out bool? simpleCurves)) return;
            if (!TryGetData(DA, "Fit Rational Curves", out bool? rationalCurves)) return;
            if (!TryGetData(DA, "Clamp Curve Knots", out bool? clampCurves)) return;
            if (!TryGetData(DA, "Surfaces As", out FileIgsWriteOptions.SurfacesMode? surfaceAs)) return;
            // An empty value here becomes default(MaxDegreeMode), the member with value 0, because
            // its GetValueOrDefault call below takes no argument.
            if (!TryGetData(DA, "Max Surface Degree", out FileIgsWriteOptions.MaxDegreeMode? maxSurfaceDegree)) return;
            if (!TryGetData(DA, "Simplify Surface", out bool? simpleSurfaces)) return;
            if (!TryGetData(DA, "Fit Rational Surfaces", out bool? rationalSurfaces)) return;
            if (!TryGetData(DA, "Clamp Surface Knots", out bool? clampSurfaces)) return;
            // The polysurface, solid and mesh modes each fall back to a named member when empty:
            // As Surfaces, As Surfaces and None.
            if (!TryGetData(DA, "Polysurfaces As", out FileIgsWriteOptions.PolySurfacesMode? polysurfaceAs)) return;
            if (!TryGetData(DA, "Solids As", out FileIgsWriteOptions.SolidsMode? solidAs)) return;
            if (!TryGetData(DA, "Meshes As", out FileIgsWriteOptions.MeshesMode? meshAs)) return;

            #region Check values validity
            // Only the version is tested with Enum.IsDefined; an integer such as 7 that is not a
            // member produces an error and no output. A defined value is then clamped by
            // Math.Max(1, Math.Min(value, 2)), so an int of 0 would become 1 and 3 would become 2.
            // An empty input takes Igesw_5_3 before the clamp.
            if (igesVersion.HasValue && !Enum.IsDefined(typeof(FileIgsWriteOptions.IgeswVersionMode), igesVersion)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid version."); return; }
            #endregion

            // Create the document
            FileIgsWriteOptions options = new FileIgsWriteOptions()
            {
                // Set the options values
                IgesVersion = (FileIgsWriteOptions.IgeswVersionMode)Math.Max(1, Math.Min((int)igesVersion.GetValueOrDefault(FileIgsWriteOptions.IgeswVersionMode.Igesw_5_3), 2)),
                IgesStringType = stringType.GetValueOrDefault(FileIgsWriteOptions.IgesStringTypeMode.Unicode),
                EolType = endOfLine.GetValueOrDefault(FileIgsWriteOptions.EolMode.Windows),
                PointType = pointAs.GetValueOrDefault(FileIgsWriteOptions.PointObjectsMode.AsPoints),
                CompositeCurvesAsSingleBsplines = polycurvesAs.HasValue ? polycurvesAs.Value != 0 : false,
                CurveMaxDegree = maxCurveDegree.GetValueOrDefault(FileIgsWriteOptions.MaxDegreeMode.Unlimited),
                SimplifyCurves = simpleCurves.GetValueOrDefault(),
                FitRationalCurves = rationalCurves.GetValueOrDefault(),
                ClampCurveEndKnots = clampCurves.GetValueOrDefault(),
                SurfaceType = surfaceAs.GetValueOrDefault(FileIgsWriteOptions.SurfacesMode.As143),
                MaxSurfaceDegree = maxSurfaceDegree.GetValueOrDefault(),
                SimplifySurfaces = simpleSurfaces.GetValueOrDefault(),
                FitRationalSurfaces = rationalSurfaces.GetValueOrDefault(),
                ClampSurfaceEndKnots = clampSurfaces.GetValueOrDefault(),
                PolySurfaceType = polysurfaceAs.GetValueOrDefault(FileIgsWriteOptions.PolySurfacesMode.AsSurfaces),
                SolidType = solidAs.GetValueOrDefault(FileIgsWriteOptions.SolidsMode.AsSurfaces),
                MeshType = meshAs.GetValueOrDefault(FileIgsWriteOptions.MeshesMode.None)
            };

            // Assign outputs
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
    }
}
