/*
 * Builds a Grasshopper meshing-settings value from an optional base setting and a set of optional
 * per-field overrides, then outputs the result alongside each of its fields. The inputs and
 * outputs arrays hold parameters in the same order as the fields. SolveInstance reads the inputs
 * in that order with a running index and writes the outputs with a second index. Reordering either
 * array without changing SolveInstance therefore misroutes values. Overrides are applied to a
 * MeshingParameters object that SolveInstance creates itself and disposes after all outputs are
 * written.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using GH_IO.Serialization;

using Rhino.Geometry;

using Grasshopper;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_MeshSettings : ZuiComponent
  {
    /// <summary>
    /// Default value for the Mesher Settings input. A MeshingParameters initializer is assigned to
    /// a ModelMeshingParameters field, so an implicit conversion is applied. GridAngle is stored in
    /// radians: 20 degrees becomes about 0.349.
    /// </summary>
    static readonly Grasshopper.Rhinoceros.ModelMeshingParameters DefaultMeshingParameters = new Rhino.Geometry.MeshingParameters()
    {
      JaggedSeams = false,
      SimplePlanes = false,
      RefineGrid = true,
      GridMinCount = 16,
      GridMaxCount = 400,
      GridAspectRatio = 20.0,
      Tolerance = 0.0,
      GridAngle = Rhino.RhinoMath.ToRadians(20.0),
      MinimumTolerance = 0.0,
      RelativeTolerance = 0.0,
      MinimumEdgeLength = 0.0,
      MaximumEdgeLength = 0.0
    };

    #region IO

    /// <summary>
    /// Order matters: SolveInstance reads these by position, incrementing iIdx once per entry, so
    /// index 0 must stay Mesher Settings and index 13 Pack Textures. Every entry is optional, so
    /// SolveInstance still runs when nothing is connected. The SubD Density description prints each
    /// enum member's numeric value through the D format specifier.
    /// </summary>
    static readonly ParamDefinition[] inputs = new[]
    {
      new ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelMeshingParameters()
        {
          Name = "Mesher Settings", 
          NickName = "Ms",
          Description = "Mesher Settings",
          Optional = true
        }.SetDefaultValue(DefaultMeshingParameters),
        ParamRelevance.Binding),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Stitch Seams", 
          NickName = "Ss",
          Description = "Edges of adjacent faces are matched up if True.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Simple Planes",
          NickName = "Sp",
          Description = "Planar faces are meshed with a minimum amount of triangles.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Refine",
          NickName = "R",
          Description = "Refine the initial grid if it exceeds tolerance accuracy.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
        {
          Name = "Min Count",
          NickName = "MnC",
          Description = "Minimum number of quads in the initial grid per face.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
        {
          Name = "Max Count",
          NickName = "MxC",
          Description = "Maximum number of quads in the initial grid per face.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Aspect Ratio",
          NickName = "Ar",
          Description = "Maximum aspect ratio of quads in the initial grid.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Max Distance",
          NickName = "MxD",
          Description = "Maximum allowed distance between center of edges and underlying surface.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Max Angle",
          NickName = "MxA",
          Description = "Maximum allowed angle between the normals of two adjacent quads.",
          Optional = true,
          AngleParameter = true,
          UseDegrees = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Min Edge",
          NickName = "MnE",
          Description = "Minimum allowed edge length.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Max Edge",
          NickName = "MxE",
          Description = "Maximum allowed edge length.",
          Optional = true
        }, 
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Use Adaptive",
          NickName = "A",
          Description = "If true, SubD surfaces will be meshed with adaptive display densities. Otherwise, they will be meshed using absolute display densities.",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
        {
          Name = "SubD Density",
          NickName = "Sd",
          Description = "SubD Mesh Density: \r\n" +
                        $"{SubDDisplayParameters.Density.ExtraCoarse:D}) Extra Coarse\r\n" +
                        $"{SubDDisplayParameters.Density.Coarse:D}) Coarse\r\n" +
                        $"{SubDDisplayParameters.Density.Medium:D}) Medium\r\n" +
                        $"{SubDDisplayParameters.Density.Fine:D}) Fine\r\n" +
                        $"{SubDDisplayParameters.Density.ExtraFine:D}) Extra Fine\r\n",
          Optional = true
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Pack Textures",
          NickName = "Pt",
          Optional = true
        },
        ParamRelevance.Primary),
    };

    /// <summary>
    /// Kept in the same order as the inputs, because SolveInstance walks this array with oIdx in
    /// step with the fields it reads from the settings.
    /// </summary>
    static readonly ParamDefinition[] outputs = new[]
    {
      new ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelMeshingParameters()
        {
          Name = "Mesher Settings", 
          NickName = "Ms",
          Description = "Mesher Settings"
        }, 
        ParamRelevance.Binding),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Stitch Seams",
          NickName = "Ss",
          Description = "Edges of adjacent faces are matched up if True."
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Simple Planes", 
          NickName = "Sp",
          Description = "Planar faces are meshed with a minimum amount of triangles."
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Refine", 
          NickName = "R",
          Description = "Refine the initial grid if it exceeds tolerance accuracy."
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
        {
          Name = "Min Count", 
          NickName = "MnC",
          Description = "Minimum number of quads in the initial grid per face."
        }, 
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
        {
          Name = "Max Count", 
          NickName = "MxC",
          Description = "Maximum number of quads in the initial grid per face."
        }, 
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Aspect Ratio", 
          NickName = "Ar",
          Description = "Maximum aspect ratio of quads in the initial grid."
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Max Distance", 
          NickName = "MxD",
          Description = "Maximum allowed distance between center of edges and underlying surface."
        },
        ParamRelevance.Primary),
      new ParamDefinition(
        new Param_Number()
        {
          Name = "Max Angle", 
          NickName = "MxA",
          Description = "Maximum allowed angle between the normals of two adjacent quads.",
          AngleParameter = true,
          UseDegrees = true,
          Minimum = 0.0,
          Maximum = 0.5,
          Validate = Param_Number.Validator.Error
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
        {
          Name = "Min Edge", 
          NickName = "MnE",
          Description = "Minimum allowed edge length."
        },
        ParamRelevance.Primary),
      new ParamDefinition(
        new Param_Number()
        {
          Name = "Max Edge", 
          NickName = "MxE",
          Description = "Maximum allowed edge length."
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Use Adaptive", 
          NickName = "A",
          Description = "If true, SubD surfaces will be meshed with adaptive display densities. Otherwise, they will be meshed using absolute display densities."
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
        {
          Name = "SubD Density", 
          NickName = "Sd",
          Description = "SubD Mesh Density: \r\n" +
                        $"{SubDDisplayParameters.Density.ExtraCoarse:D}) Extra Coarse\r\n" +
                        $"{SubDDisplayParameters.Density.Coarse:D}) Coarse\r\n" +
                        $"{SubDDisplayParameters.Density.Medium:D}) Medium\r\n" +
                        $"{SubDDisplayParameters.Density.Fine:D}) Fine\r\n" +
                        $"{SubDDisplayParameters.Density.ExtraFine:D}) Extra Fine\r\n"
        },
        ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean()
        {
          Name = "Pack Textures", 
          NickName = "Pt",
          Optional = true
        },
        ParamRelevance.Primary),
    };
    #endregion

    public override GH_Exposure Exposure => GH_Exposure.primary;
    /// <summary>
    /// Registers the component under category Mesh, subcategory Util, using the same text for name
    /// and nickname.
    /// </summary>
    public Component_MeshSettings()
      : base("Mesher Settings",
             "Mesher Settings",
             "Sets up some custom mesher settings.",
             "Mesh", "Util")
    {
    }
    protected override Bitmap Icon => IOComponents.Properties.Resources.MeshSettingsCustom_24x24;
    /// <summary>
    /// Identifies this component type in saved definitions; changing it breaks loading of existing
    /// files.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}");

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Runs after the base maintenance so the named values are attached to whichever SubD Density
    /// input currently exists.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();
      // IndexOfInputParam gives -1 when no input has this name, and the type pattern also rejects
      // a parameter of another kind, so both cases skip the setup.
      int idx = Params.IndexOfInputParam("SubD Density");
      if (idx >= 0 && Params.Input[idx] is Param_Integer param)
      {
        // Clearing first keeps repeated maintenance calls from stacking duplicate entries.
        param.ClearNamedValues();
        // These are literal integers 1 to 5. SolveInstance passes the chosen number through
        // ClampDisplayDensity, so a value outside the valid range is bounded there.
        param.AddNamedValue("Extra Coarse", 1);
        param.AddNamedValue("Coarse", 2);
        param.AddNamedValue("Medium", 3);
        param.AddNamedValue("Fine", 4);
        param.AddNamedValue("Extra Fine", 5);
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each read advances iIdx by one, so the sequence of calls below must match the order of the
      // inputs array exactly. A nullable that stays null is treated further down as "not
      // supplied".
      int iIdx = 0;
      TryGetData(DA, inputs[iIdx++].Param.Name, out Grasshopper.Rhinoceros.ModelMeshingParameters meshSettings);
      TryGetData(DA, inputs[iIdx++].Param.Name, out bool? stitchSeams);
      TryGetData(DA, inputs[iIdx++].Param.Name, out bool? simplePlanes);
      TryGetData(DA, inputs[iIdx++].Param.Name, out bool? refine);
      TryGetData(DA, inputs[iIdx++].Param.Name, out int? minCount);
      TryGetData(DA, inputs[iIdx++].Param.Name, out int? maxCount);
      TryGetData(DA, inputs[iIdx++].Param.Name, out double? aspectRatio);
      TryGetData(DA, inputs[iIdx++].Param.Name, out double? maxDistance);
      // The angle input is shown in degrees, but it is read as radians so it can go straight into
      // GridAngle.
      TryGetRadians(DA, inputs[iIdx++].Param.Name, out double? maxAngle);
      TryGetData(DA, inputs[iIdx++].Param.Name, out double? minEdge);
      TryGetData(DA, inputs[iIdx++].Param.Name, out double? maxEdge); 
      TryGetData(DA, inputs[iIdx++].Param.Name, out bool? useAdaptive);
      TryGetData(DA, inputs[iIdx++].Param.Name, out Rhino.Geometry.SubDDisplayParameters.Density? density);
      TryGetData(DA, inputs[iIdx++].Param.Name, out bool? packTextures);

      // settings is null when no base setting arrived. Otherwise it is a separate
      // MeshingParameters that this method edits and disposes at the end.
      var settings = meshSettings?.ToMeshingParameters(null);
      // If no override has a value, meshSettings passes through unchanged. settings, if present,
      // is then used only to report the fields of the incoming value.
      if (AnyHasValue(stitchSeams, simplePlanes, refine, minCount, maxCount, aspectRatio, maxDistance, maxAngle, minEdge, maxEdge, useAdaptive, density, packTextures))
      {
        // Without a base setting the edit starts from a default-constructed MeshingParameters, not
        // from DefaultMeshingParameters.
        settings ??= new Rhino.Geometry.MeshingParameters();
        // The input means "stitch", and the stored flag means the opposite: Stitch Seams true sets
        // JaggedSeams false.
        if (stitchSeams.HasValue) settings.JaggedSeams = !stitchSeams.Value;
        if (simplePlanes.HasValue) settings.SimplePlanes = simplePlanes.Value;
        if (refine.HasValue) settings.RefineGrid = refine.Value;
        if (minCount.HasValue) settings.GridMinCount = minCount.Value;
        if (maxCount.HasValue) settings.GridMaxCount = maxCount.Value;
        if (aspectRatio.HasValue) settings.GridAspectRatio = aspectRatio.Value;
        if (maxDistance.HasValue) settings.Tolerance = maxDistance.Value;
        // Already in radians because of TryGetRadians above.
        if (maxAngle.HasValue) settings.GridAngle = maxAngle.Value;
        if (minEdge.HasValue) settings.MinimumEdgeLength = minEdge.Value;
        if (maxEdge.HasValue) settings.MaximumEdgeLength = maxEdge.Value;
        // Changes only the adaptive/absolute mode. The current density level is read first and
        // then re-applied in the requested mode, so the level itself is preserved.
        if (useAdaptive.HasValue)
        {
          var sdparams = settings.SubDDisplayParameters();
          var v = sdparams.DisplayDensity(Rhino.Geometry.SubD.Empty);

          if (useAdaptive.Value)
            sdparams.SetAdaptiveDisplayDensity(v);
          else
            sdparams.SetAbsoluteDisplayDensity(v);
          // The edited display parameters are written back explicitly; the code does not rely on
          // changes to sdparams alone reaching settings.
          settings.SetSubDDisplayParameters(sdparams);
        }
        // Runs after the Use Adaptive block, so it sees any mode just set there. For example, with
        // Use Adaptive false and density 4, the first block switches to absolute mode at the old
        // level. This block then finds DisplayDensityIsAdaptive false and sets absolute level 4.
        if (density.HasValue)
        {
          var sdparams = settings.SubDDisplayParameters();
          // The enum goes to int and then to uint. A negative int becomes a large uint before
          // ClampDisplayDensity bounds it.
          var v = Rhino.Geometry.SubDDisplayParameters.ClampDisplayDensity((uint)(int)density);

          if (sdparams.DisplayDensityIsAdaptive)
            sdparams.SetAdaptiveDisplayDensity(v);
          else
            sdparams.SetAbsoluteDisplayDensity(v);
          settings.SetSubDDisplayParameters(sdparams);
        }
        // True selects PackedScaledNormalized and false selects UnpackedUnscaledNormalized; no
        // other texture range is reachable from this input.
        if (packTextures.HasValue)
          settings.TextureRange = packTextures.Value ? Rhino.Geometry.MeshingParameterTextureRange.PackedScaledNormalized : Rhino.Geometry.MeshingParameterTextureRange.UnpackedUnscaledNormalized;

        // The Mesher Settings output now carries the edited settings instead of the incoming
        // value.
        meshSettings = settings;
      }

      // Output index walks the outputs array in the same order as the fields written below.
      int oIdx = 0;
      // The combined setting is always the first output attempted, whether or not any settings
      // exist.
      TrySetData(DA, outputs[oIdx++].Param.Name, () => meshSettings);
      // With neither a base setting nor any override, only the Mesher Settings output is attempted
      // and the field outputs are skipped.
      if (settings is not null)
      {
        // Inverted back so the output matches the meaning of the Stitch Seams input.
        TrySetData(DA, outputs[oIdx++].Param.Name, () => !settings.JaggedSeams);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.SimplePlanes);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.RefineGrid);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.GridMinCount);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.GridMaxCount);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.GridAspectRatio);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.Tolerance);
        // GridAngle is in radians; TrySetRadians is used as the counterpart of TryGetRadians on
        // the input side.
        TrySetRadians(DA, outputs[oIdx++].Param.Name, () => settings.GridAngle);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.MinimumEdgeLength);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.MaximumEdgeLength);
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.SubDDisplayParameters().DisplayDensityIsAdaptive);
        // Reports the density level by the same DisplayDensity(SubD.Empty) query used by the Use
        // Adaptive block above.
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.SubDDisplayParameters().DisplayDensity(Rhino.Geometry.SubD.Empty));
        // Reports true only for PackedScaledNormalized; any other texture range reports false.
        TrySetData(DA, outputs[oIdx++].Param.Name, () => settings.TextureRange == Rhino.Geometry.MeshingParameterTextureRange.PackedScaledNormalized);

        // The getter lambdas above capture settings, so disposal must stay after the last
        // TrySetData call.
        settings.Dispose();
      }
    }
  }
}
