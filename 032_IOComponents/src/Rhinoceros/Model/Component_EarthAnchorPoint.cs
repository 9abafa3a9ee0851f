/*
 * Edits or creates an Earth anchor point, which ties a plane in the model to a latitude, longitude
 * and elevation on Earth, and then splits it back into its parts. SolveInstance reads the inputs
 * in the order of the static inputs array. If any value input is set, it copies an incoming
 * location, or a blank one, into an Attributes object, replaces only the supplied fields and
 * rebuilds the location. It then writes each field to the output in the order of the outputs
 * array. VariableParameterMaintenance adds named values to the latitude, longitude and
 * elevation-system parameters.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino.DocObjects;

using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros;

namespace IOComponents.Rhinoceros.Model
{
  public partial class Component_EarthAnchorPoint : ZuiComponent
  {
    /// <summary>
    /// Input definitions shared by every instance and built once in the static constructor.
    /// SolveInstance reads them by position, so their order must match its sequence of reads.
    /// </summary>
    private readonly static ParamDefinition[] inputs;

    /// <summary>
    /// Output definitions shared by every instance. SolveInstance writes them by position, so
    /// reordering this array would send values to the wrong outputs.
    /// </summary>
    private readonly static ParamDefinition[] outputs;

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.primary; }
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{d90292fd-dd7e-4579-95af-af741fc50677}"); }
    }

    protected override Bitmap Icon
    {
      get { return Properties.Resources.EarthAnchorPoint_24x24; }
    }
    public Component_EarthAnchorPoint()
      : base
      (
        "Model Earth Location",
        "Earth Location",
        "Associates a model location and orientation with a latitude, longitude, and elevation value on Earth.",
        ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory
      )
    { }

    protected override ParamDefinition[] Inputs
    {
      get { return inputs; }
    }
    protected override ParamDefinition[] Outputs
    {
      get { return outputs; }
    }

    /// <summary>
    /// Runs after the base maintenance and rebuilds the named-value presets on parameters found by
    /// name. A parameter that is absent or of another type is skipped.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // IndexOfInputParam gives a negative index when no input has this name, so that case is
      // skipped.
      int L = Params.IndexOfInputParam("Latitude");
      if (L >= 0)
      {
        var latitude = Params.Input[L] as Param_Number;
        if (latitude is object)
        {
          // The list is cleared first so that running maintenance again does not add duplicate
          // presets.
          latitude.ClearNamedValues();
          // Presets use the same scale as the input's Minimum and Maximum, where 0.25 is labelled
          // North Pole and -0.25 South Pole.
          latitude.AddNamedValue(0.25, "North Pole");
          latitude.AddNamedValue("Artic Circle", 0.18472222222222223);
          latitude.AddNamedValue("Tropic of Cancer", 0.06527777777777778);
          latitude.AddNamedValue(0.00, "Equator");
          latitude.AddNamedValue("Tropic of Capricorn", -0.06527777777777778);
          latitude.AddNamedValue("Antarctic Circle", -0.18472222222222223);
          latitude.AddNamedValue(-0.25, "South Pole");
        }
      }

      int O = Params.IndexOfInputParam("Longitude");
      if (O >= 0)
      {
        var longitude = Params.Input[O] as Param_Number;
        if (longitude is object)
        {
          // The longitude presets cover the -0.5 to 0.5 input range in quarter steps, with 0.5
          // labelled 180°.
          longitude.ClearNamedValues();
          longitude.AddNamedValue(0.00, "0°");
          longitude.AddNamedValue(-0.25, "90°W");
          longitude.AddNamedValue(0.25, "90°E");
          longitude.AddNamedValue(0.50, "180°");
        }
      }

      // This parameter is on both the input side and the output side, so both sides get the same
      // labels.
      foreach (var side in (GH_ParameterSide[]) Enum.GetValues(typeof(GH_ParameterSide)))
      {
        var elevation = Params.GetParam("Elevation Coord System", side) as Param_Integer;
        if (elevation is object)
        {
          elevation.ClearNamedValues();
          elevation.AddNamedValue(0, "Unset");
          elevation.AddNamedValue(1, "Ground Level");
          elevation.AddNamedValue(2, "Mean Sea Level");
          elevation.AddNamedValue(3, "Center of Earth");
          elevation.AddNamedValue(5, "WGS 84");
          elevation.AddNamedValue(6, "EGM 2008");
        }
      }
    }

    /// <summary>
    /// Returns early with no outputs when the Location input cannot be read or when the elevation
    /// system is not a defined enum value.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      // Only the Location read can stop the solve here. The other reads leave their variables null
      // when nothing is supplied.
      if (!TryGetData(DA, inputs[i++].Param.Name, out ModelEarthAnchorPoint location)) { return; }

      TryGetData(DA, inputs[i++].Param.Name, out string name);
      TryGetData(DA, inputs[i++].Param.Name, out Rhino.Geometry.Plane? modelCompass);
      TryGetDegrees(DA, inputs[i++].Param.Name, out double? latitude);
      TryGetDegrees(DA, inputs[i++].Param.Name, out double? longitude);
      TryGetData(DA, inputs[i++].Param.Name, out double? elevation);
      TryGetData(DA, inputs[i++].Param.Name, out EarthCoordinateSystem? elevationCoordinateSystem);

      // Name is not among the values checked here, so a Name with no other value set leaves an
      // incoming location unchanged.
      if (AnyHasValue(location, modelCompass, latitude, longitude, elevation, elevationCoordinateSystem))
      {
        // Starting from the incoming location's attributes keeps every field that is not
        // overridden below.
        var attributes = location?.ToAttributes() ?? new ModelEarthAnchorPoint.Attributes();

        if (name is object) { attributes.Name = name; }
        if (modelCompass is object) { attributes.ModelCompass = modelCompass; }
        if (latitude is object) { attributes.Latitude = latitude.Value; }
        if (longitude is object) { attributes.Longitude = longitude.Value; }
        // Elevation comes in as model units and is stored in meters. For example, in a millimeter
        // document MetersPerUnit is 0.001, so 1500 becomes 1.5.
        if (elevation is object) { attributes.Elevation = elevation.Value * new ModelUnitSystem(ActiveSpace.ModelSpace, OnPingDocument()?.RhinoDocument).MetersPerUnit; }
        if (elevationCoordinateSystem is object) { attributes.ElevationCoordinateSystem = elevationCoordinateSystem; }

        // An integer such as 4 can be cast to EarthCoordinateSystem without being a named member,
        // so it is checked here and the solve stops before any output is set.
        if (attributes.ElevationCoordinateSystem is object && !Enum.IsDefined(typeof(EarthCoordinateSystem), attributes.ElevationCoordinateSystem))
        {
          AddRuntimeMessage
          (
            GH_RuntimeMessageLevel.Warning,
            $"'{(int) attributes.ElevationCoordinateSystem}' is not a valid elevation zero value"
          );

          return;
        }

        location = attributes.ToModelData() as ModelEarthAnchorPoint;
      }

      // Location is still null when no Location was given and no value input was set, and then
      // every output stays empty.
      if (location is object)
      {
        int j = 0;
        TrySetData(DA, outputs[j++].Param.Name, () => location);
        TrySetData(DA, outputs[j++].Param.Name, () => location.Name);
        TrySetData(DA, outputs[j++].Param.Name, () => location.ModelCompass);
        TrySetDegrees(DA, outputs[j++].Param.Name, () => location.Latitude);
        TrySetDegrees(DA, outputs[j++].Param.Name, () => location.Longitude);
        // This reverses the input conversion: stored meters are divided by MetersPerUnit, so 1.5 m
        // gives 1500 in a millimeter document. A missing elevation stays null.
        TrySetData(DA, outputs[j++].Param.Name, () => location.Elevation is double value ? value / new ModelUnitSystem(ActiveSpace.ModelSpace, OnPingDocument()?.RhinoDocument).MetersPerUnit : (double?) null);
        TrySetData(DA, outputs[j++].Param.Name, () => location.ElevationCoordinateSystem);
      }
    }

    /// <summary>
    /// Builds the shared parameter definitions once for the type, before any instance uses them.
    /// </summary>
    static Component_EarthAnchorPoint()
    {
      // Every input is optional. Longitude spans a full turn (-0.5 to 0.5) and uses the Wrap
      // validator, while latitude spans half that range and uses the Error validator.
      inputs = new[]
      {
        new ParamDefinition
        (
          new Param_EarthAnchorPoint()
          {
            Name = "Location",
            NickName = "L",
            Description = "Earth location",
            Optional = true,
          },
          ParamRelevance.Binding
        ),

        new ParamDefinition
        (
          new Param_String()
          {
            Name = "Name",
            NickName = "N",
            Description = "Name of this Earth location",
            Optional = true,
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Plane()
          {
            Name = "Anchor",
            NickName = "A",
            Description = "Plane in model coordinates to associate with the longitude, latitude, and elevation values. The origin of the plane represents the model base point, while the X-axis and Y-axis represent East and North compass directions respectively",
            Optional = true,
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Number
          {
            Name = "Latitude",
            NickName = "La",
            Description = "Latitude on Earth.",
            Optional = true,
            AngleParameter = true,
            UseDegrees = true,
            Minimum = -0.25,
            Maximum =  0.25,
            Validate = Param_Number.Validator.Error,
          },
           ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Number
          {
            Name = "Longitude",
            NickName = "Lo",
            Description = "Longitude on Earth",
            Optional = true,
            AngleParameter = true,
            UseDegrees = true,
            Minimum = -0.50,
            Maximum =  0.50,
            Validate = Param_Number.Validator.Wrap,
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Number
          {
            Name = "Elevation",
            NickName = "E",
            Description =
              $"Elevation on Earth.",
            Optional = true,
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Integer()
          {
            Name = "Elevation Coord System",
            NickName = "Ecs",
            Description = "The zero level convention relating to a location on Earth.",
            Optional = true,
          },
          ParamRelevance.Secondary
        ),
      };

      // The outputs mirror the inputs one for one, with no Optional flags. The Elevation output is
      // stated in model units because SolveInstance converts it back from meters.
      outputs = new[]
      {
        new ParamDefinition
        (
          new Param_EarthAnchorPoint()
          {
            Name = "Location",
            NickName = "L",
            Description = "Earth location",
          },
          ParamRelevance.Binding
        ),

        new ParamDefinition
        (
          new Param_String()
          {
            Name = "Name",
            NickName = "N",
            Description = "Name of this Earth location",
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Plane()
          {
            Name = "Anchor",
            NickName = "A",
            Description = "Plane in model coordinates to associate with the longitude, latitude, and elevation values. The origin of the plane represents the model base point, while the X-axis and Y-axis represent East and North compass directions respectively",
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Number
          {
            Name = "Latitude",
            NickName = "La",
            Description = "Latitude on Earth.",
            AngleParameter = true,
            UseDegrees = true,
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Number
          {
            Name = "Longitude",
            NickName = "Lo",
            Description = "Longitude on Earth.",
            AngleParameter = true,
            UseDegrees = true,
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Number
          {
            Name = "Elevation",
            NickName = "E",
            Description =
              $"Elevation on Earth.\r\n" +
              $"In model units.",
          },
          ParamRelevance.Primary
        ),

        new ParamDefinition
        (
          new Param_Integer()
          {
            Name = "Elevation Coord System",
            NickName = "Ecs",
            Description = "The zero level convention relating to a location on Earth.",
          },
          ParamRelevance.Secondary
        ),
      };
    }
  }
}
