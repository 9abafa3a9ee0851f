/*
 * Builds a render sun from explicit angles. SolveInstance reads an optional incoming sun and
 * optional overrides for enabled state, intensity, azimuth, altitude and North. It copies the
 * sun's attributes, or starts from fresh ones, and applies only the overrides that were supplied.
 * It then emits the resulting sun together with its individual properties. The input and output
 * definition arrays are read by position, so their order must match the sequence of reads and
 * writes in SolveInstance, while VariableParameterMaintenance attaches named preset values to the
 * three angle inputs.
 */
#pragma warning disable SYSLIB5004

namespace IOComponents.Rhinoceros.Render;

using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

public class Component_SunManual : ZuiComponent
{
    public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

    /// <summary>
    /// This identifier is how saved documents find this component again, so it must stay constant.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{EBF48843-1AE3-43E0-BDD3-1AE99D723B73}");

    /// <summary>
    /// Order here is a contract: SolveInstance walks this array with a running index, reading Sun,
    /// Enabled, Intensity, Azimuth, Altitude and North in that sequence, so reordering entries
    /// alone would bind values to the wrong names. Angle limits are fractions of a full turn.
    /// Azimuth and North run from 0 to 1 and wrap. Altitude runs from -0.25 to 0.25, which is -90°
    /// to 90°, and is an error outside that range. A negative intensity is an error.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    [
        new ParamDefinition(new Param_ModelRenderSun
        {
            Name = "Sun",
            NickName = "S",
            Description = "The Rhino sun",
            Optional = true
        }),
        new ParamDefinition(new Param_Boolean
        {
            Name = "Enabled",
            NickName = "E",
            Description = "Defines if the sun is turned on (True) or off (False)",
            Optional = true
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Intensity",
            NickName = "I",
            Description = "Light intensity",
            Optional = true,
            Minimum = 0.0,
            Validate = Param_Number.Validator.Error
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Azimuth",
            NickName = "Az",
            Description = "The Azimuth angle." + Environment.NewLine +
                          "Azimuth is the compass angle from North.",
            Optional = true,
            AngleParameter = true,
            UseDegrees = true,
            Minimum = 0.0,
            Maximum = 1.0,
            Validate = Param_Number.Validator.Wrap
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Altitude",
            NickName = "Al",
            Description = "The Altitude angle." + Environment.NewLine +
                          "Altitude is the angle above the ground plane.",
            Optional = true,
            AngleParameter = true,
            UseDegrees = true,
            Minimum = -0.25,
            Maximum = 0.25,
            Validate = Param_Number.Validator.Error
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "North",
            NickName = "N",
            Description = "The angle of North." + Environment.NewLine +
                          "North is the angle between positive World X axis and model North, as measured on World XY plane.",
            Optional = true,
            AngleParameter = true,
            UseDegrees = true,
            Minimum = 0.0,
            Maximum = 1.0,
            Validate = Param_Number.Validator.Wrap
        }, relevance: ParamRelevance.Secondary),
    ];

    /// <summary>
    /// Outputs mirror the inputs in the same order, because SolveInstance writes them with a fresh
    /// running index. They carry no limits since they only report the finished sun's values.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    [
        new ParamDefinition(new Param_ModelRenderSun
        {
            Name = "Sun",
            NickName = "S",
            Description = "The Rhino sun"
        }),
        new ParamDefinition(new Param_Boolean
        {
            Name = "Enabled",
            NickName = "E",
            Description = "Defines if the sun is turned on (True) or off (False)"
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Intensity",
            NickName = "I",
            Description = "Light intensity"
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Azimuth",
            NickName = "Az",
            Description = "The Azimuth angle." + Environment.NewLine +
                          "Azimuth is the compass angle from North.",
            AngleParameter = true,
            UseDegrees = true
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "Altitude",
            NickName = "Al",
            Description = "The Altitude angle." + Environment.NewLine +
                          "Altitude is the angle above the ground plane.",
            AngleParameter = true,
            UseDegrees = true,
        }, relevance: ParamRelevance.Primary),
        new ParamDefinition(new Param_Number
        {
            Name = "North",
            NickName = "N",
            Description = "The angle of North." + Environment.NewLine +
                          "North is the angle between positive World X axis and model North, as measured on World XY plane.",
            AngleParameter = true,
            UseDegrees = true
        }, relevance: ParamRelevance.Secondary)
    ];

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override System.Drawing.Bitmap Icon => Properties.Resources.SunLight_Manual_24x24;

    /// <summary>
    /// Names, description and category placement go to the base class; the body has nothing to set
    /// up.
    /// </summary>
    public Component_SunManual() : base(
        name: "Sun (Manual Control)",
        nickname: "Sun",
        description: "Sun from North angle, azimuth, and altitude values.",
        ModuleOptions.ComponentsCategory,
        ModuleOptions.SceneSubcategory)
    { }

    public override void VariableParameterMaintenance()
    {
        // The base call runs first so the parameter list is settled before presets are attached by
        // looking parameters up by name.
        base.VariableParameterMaintenance();

        int i;
        // Lookup is by name, not fixed index. If the input is absent the index is negative and the
        // block is skipped; the type test also skips it if it is not a number parameter.
        i = Params.IndexOfInputParam("Azimuth");
        if (i >= 0 && Params.Input[i] is Param_Number param_azimuth)
        {
            // Clearing first keeps repeated maintenance calls from stacking duplicate presets.
            param_azimuth.ClearNamedValues();
            // Presets are fractions of a turn measured as a compass angle from North, so 0.25 is
            // 90°, East.
            param_azimuth.AddNamedValue(0.0, "North");
            param_azimuth.AddNamedValue(0.25, "East");
            param_azimuth.AddNamedValue(0.5, "South");
            param_azimuth.AddNamedValue(0.75, "West");
        }

        i = Params.IndexOfInputParam("Altitude");
        if (i >= 0 && Params.Input[i] is Param_Number param_altitude)
        {
            param_altitude.ClearNamedValues();
            param_altitude.AddNamedValue(0.0, "Horizon");
            // 1/432 of a turn is about 0.83 degrees, 1/60 is 6, 1/30 is 12 and 1/20 is 18. These
            // values are negative, because twilight is measured below the horizon.
            param_altitude.AddNamedValue(-1.0 / 432.0, "Apparent Twilight");
            param_altitude.AddNamedValue(-1.0 / 60.0, "Civil Twilight");
            param_altitude.AddNamedValue(-1.0 / 30.0, "Nautical Twilight");
            param_altitude.AddNamedValue(-1.0 / 20.0, "Astronomical Twilight");
            // References above the horizon are 1/36 (10°), 1/12 (30°), 1/8 (45°) and 1/6 (60°).
            // Zenith and Nadir at ±1/4 (90°) sit exactly on the ends of the input's allowed range.
            param_altitude.AddNamedValue(1.0 / 36.0, "Low reference");
            param_altitude.AddNamedValue(1.0 / 12.0, "Common reference");
            param_altitude.AddNamedValue(1.0 / 8.0, "Mid reference");
            param_altitude.AddNamedValue(1.0 / 6.0, "High reference");
            param_altitude.AddNamedValue(1.0 / 4.0, "Zenith");
            param_altitude.AddNamedValue(-1.0 / 4.0, "Nadir");
        }

        i = Params.IndexOfInputParam("North");
        if (i >= 0 && Params.Input[i] is Param_Number param_north)
        {
            param_north.ClearNamedValues();
            // North is measured from World +X, so 0.25 of a turn (90°) puts model North along +Y.
            param_north.AddNamedValue(0.0, "+X axis");
            param_north.AddNamedValue(0.25, "+Y axis");
            param_north.AddNamedValue(0.5, "-X axis");
            param_north.AddNamedValue(0.75, "-Y axis");
        }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
        // One running index serves all reads so each read takes the next input definition; it is
        // reset to 0 before the outputs.
        int i = 0;

        // Inputs
        if (!TryGetData<ModelRenderSun>(DA, inputs[i++].Param.Name, out ModelRenderSun sun))
            return;
        if (!TryGetData<Boolean>(DA, inputs[i++].Param.Name, out Boolean? enabled))
            return;
        if (!TryGetData<Double>(DA, inputs[i++].Param.Name, out Double? intensity))
            return;
        if (!TryGetDegrees(DA, inputs[i++].Param.Name, out Double? azimuth))
            return;
        if (!TryGetDegrees(DA, inputs[i++].Param.Name, out Double? altitude))
            return;
        if (!TryGetDegrees(DA, inputs[i++].Param.Name, out Double? north))
            return;

        // Processing

        if (altitude is not null || azimuth is not null || north is not null || enabled is not null || intensity is not null)
        {
            ModelRenderSun.Attributes attributes = sun?.ToAttributes() ?? new ModelRenderSun.Attributes();

            if (enabled is not null)
                attributes.Enabled = enabled;

            if (intensity is not null)
                attributes.Intensity = intensity;

            // Manual is forced on whenever any override is applied, even if only Enabled or
            // Intensity changed.
            attributes.Manual = true;

            if (north is not null)
                attributes.North = north;

            if (azimuth is not null)
                attributes.Azimuth = azimuth;

            if (altitude is not null)
                attributes.Altitude = altitude;

            // The result is cast with as, so if the model data is not a ModelRenderSun, sun
            // becomes null and the outputs are skipped.
            sun = attributes.ToModelData() as ModelRenderSun;
        }

        // Outputs
        {
            i = 0;
            // Outputs are written only for a non-null sun, in the same order as the outputs array.
            // Each value is taken from the final sun, and the angles go through TrySetDegrees to
            // match how they were read.
            if (sun is not null)
            {
                TrySetData(DA, outputs[i++].Param.Name, () => sun);
                TrySetData(DA, outputs[i++].Param.Name, () => sun.Enabled);
                TrySetData(DA, outputs[i++].Param.Name, () => sun.Intensity);
                TrySetDegrees(DA, outputs[i++].Param.Name, () => sun.Azimuth);
                TrySetDegrees(DA, outputs[i++].Param.Name, () => sun.Altitude);
                TrySetDegrees(DA, outputs[i++].Param.Name, () => sun.North);
            }
        }
    }
}
