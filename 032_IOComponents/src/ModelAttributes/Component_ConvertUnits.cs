/*
 * Converts one piece of Grasshopper data from a source unit system to a target unit system and
 * passes both unit systems through to the outputs. SolveInstance reads the three inputs in the
 * order of the inputs array. It resolves each unit system against the active Rhino document when
 * needed and derives one scale factor from their meters-per-unit values. It then applies that
 * factor according to the runtime type of the data. Types it cannot scale produce a warning and a
 * null result, while the unit systems are still output.
 */
using System;

namespace IOComponents.ModelAttributes
{
  public class Component_ConvertUnits : ZuiComponent
  {
    /// <summary>
    /// Exposure setting for what tab the components will live on.
    /// </summary>
    public override Grasshopper.Kernel.GH_Exposure Exposure => Grasshopper.Kernel.GH_Exposure.hidden;

    /// <summary>
    /// Unique identity guid for icon buffer and deserialization routines.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{A3A15B59-10F5-4625-8086-7D36F90E7C3C}");

    /// <summary>
    /// The 'small' icon used on canvas to represent this definition.
    /// </summary>
    protected override System.Drawing.Bitmap Icon => IOComponents.UIUtility.LoadSVG("UnitsAttribute");

    /// <summary>
    /// Initializes a new instance of the component
    /// </summary>
    public Component_ConvertUnits()
      : base("Convert Units", "C-Units", "Performs a unit conversion on input Data", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
    }

    /// <summary>
    /// Inputs are read by position in SolveInstance, so this order (data, source, target) must stay
    /// in step with the reads there; both unit systems default to model units.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[3]
    {
      new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_GenericObject
      {
        Name = "Data",
        NickName = "D",
        Description = "Data in source units"
      }.SetDefaultValue(new Grasshopper.Kernel.Types.GH_Number(1.0))),
      new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelUnitSystem
      {
        Name = "Source",
        NickName = "S",
        Description = "Source unit system"
      }.SetDefaultValue((Grasshopper.Rhinoceros.ModelUnitSystem)Grasshopper.Rhinoceros.ModelUnitSystem.Value.ModelUnits), ZuiComponent.ParamRelevance.Primary),
      new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelUnitSystem
      {
        Name = "Target",
        NickName = "T",
        Description = "Target unit system"
      }.SetDefaultValue((Grasshopper.Rhinoceros.ModelUnitSystem)Grasshopper.Rhinoceros.ModelUnitSystem.Value.ModelUnits), ZuiComponent.ParamRelevance.Primary)
    };

    /// <summary>
    /// Outputs are written in this same order by SolveInstance; the two unit-system outputs echo
    /// the systems actually used after resolution.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[3]
    {
      new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_GenericObject
      {
        Name = "Data",
        NickName = "D",
        Description = "Data in target units"
      }),
      new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelUnitSystem
      {
        Name = "Source",
        NickName = "S",
        Description = "Source unit system"
      }, ZuiComponent.ParamRelevance.Occasional),
      new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelUnitSystem
      {
        Name = "Target",
        NickName = "T",
        Description = "Target unit system"
      }, ZuiComponent.ParamRelevance.Occasional)
    };

    protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

    protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
    {
      var inputIndex = 0;

      // Each read advances inputIndex, and any failed read ends the solve with no outputs set.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Grasshopper.Kernel.Types.IGH_Goo oldData)) return;
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Grasshopper.Rhinoceros.ModelUnitSystem sourceUnitSystem)) return;
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Grasshopper.Rhinoceros.ModelUnitSystem targetUnitSystem)) return;

      // When a unit system carries an active space, it is rebuilt from the active Rhino document
      // so that MetersPerUnit reflects that document's current units. A missing one is read as
      // model units, the inputs' default.
      if (sourceUnitSystem == null || sourceUnitSystem.ActiveSpace != Rhino.DocObjects.ActiveSpace.None)
        sourceUnitSystem = new Grasshopper.Rhinoceros.ModelUnitSystem(sourceUnitSystem?.ActiveSpace ?? Rhino.DocObjects.ActiveSpace.ModelSpace, Grasshopper.Instances.ActiveRhinoDoc);
      if (targetUnitSystem == null || targetUnitSystem.ActiveSpace != Rhino.DocObjects.ActiveSpace.None)
        targetUnitSystem = new Grasshopper.Rhinoceros.ModelUnitSystem(targetUnitSystem?.ActiveSpace ?? Rhino.DocObjects.ActiveSpace.ModelSpace, Grasshopper.Instances.ActiveRhinoDoc);

      var notSupported = false;
      // Converts a value in source units to meters and then to target units. For example,
      // millimeters (0.001) to meters (1.0) gives 0.001, so 2500 becomes 2.5.
      var unitScale = sourceUnitSystem.MetersPerUnit / targetUnitSystem.MetersPerUnit;

      Grasshopper.Kernel.Types.IGH_Goo newData = oldData;
      switch (oldData)
      {
        // Null input is passed through unchanged and is not reported as unsupported.
        case null:
          break;

        case Grasshopper.Kernel.Types.GH_Integer @int:
          // An integer result is usually fractional, so it is output as a GH_Number rather than as
          // an integer.
          newData = new Grasshopper.Kernel.Types.GH_Number(@int.Value * (double)unitScale);
          break;

        case Grasshopper.Kernel.Types.GH_String str:
          var number = default(Grasshopper.Kernel.Types.GH_Number);
          // Only text that parses as a number is scaled, and the result is formatted back into a
          // string; other text is flagged as unsupported.
          if (Grasshopper.Kernel.GH_Convert.ToGHNumber(str, Grasshopper.Kernel.GH_Conversion.Primary, ref number))
            newData = new Grasshopper.Kernel.Types.GH_String(Grasshopper.Kernel.GH_Format.FormatDouble(number.Value * unitScale));
          else
            notSupported = true;
          break;

        case Grasshopper.Kernel.Types.GH_Number num:
          newData = new Grasshopper.Kernel.Types.GH_Number(num.Value * (double)unitScale);
          break;

        case Grasshopper.Kernel.Types.GH_ComplexNumber complexnum:
          newData = new Grasshopper.Kernel.Types.GH_ComplexNumber(complexnum.Value * Convert.ToDouble(unitScale));
          break;

        case Grasshopper.Kernel.Types.GH_Interval interval:
          // Both ends of the interval are scaled, so its length scales by the same factor.
          newData = new Grasshopper.Kernel.Types.GH_Interval(new Rhino.Geometry.Interval(interval.Value.T0 * (double)unitScale, interval.Value.T1 * (double)unitScale));
          break;

        case Grasshopper.Kernel.Types.GH_Interval2D interval2D:
          newData = new Grasshopper.Kernel.Types.GH_Interval2D(new Grasshopper.Kernel.Types.UVInterval(
            new Rhino.Geometry.Interval(interval2D.Value.U.T0 * (double)unitScale, interval2D.Value.U.T1 * (double)unitScale),
            new Rhino.Geometry.Interval(interval2D.Value.V.T0 * (double)unitScale, interval2D.Value.V.T1 * (double)unitScale)
            ));
          break;

        case Grasshopper.Kernel.Types.GH_Field _:
          notSupported = true;
          break;

        case Grasshopper.Kernel.Types.GH_Point pt:
          newData = new Grasshopper.Kernel.Types.GH_Point(pt.Value * (double)unitScale);
          break;

        case Grasshopper.Kernel.Types.GH_Vector vec:
          newData = new Grasshopper.Kernel.Types.GH_Vector(vec.Value * (double)unitScale);
          break;

        case Grasshopper.Kernel.Types.GH_Transform trn:
          // The scale, about the world origin, is multiplied on the left, so it applies after the
          // existing transform.
          newData = new Grasshopper.Kernel.Types.GH_Transform(Rhino.Geometry.Transform.Scale(Rhino.Geometry.Point3d.Origin, (double)unitScale) * trn.Value);
          break;

        // The switch takes the first matching case, so the specific types above are handled before
        // any remaining geometric goo reaches here. The geometry is duplicated first, so the input
        // object is not transformed in place.
        case Grasshopper.Kernel.Types.IGH_GeometricGoo geomGoo:
          newData = geomGoo.DuplicateGeometry().Transform(Rhino.Geometry.Transform.Scale(Rhino.Geometry.Point3d.Origin, (double)unitScale));
          break;

        case Grasshopper.Rhinoceros.Model.ModelObject comp:
          var attr = comp.ToAttributes();
          // The runtime id is cleared so the scaled copy does not stay tied to the original model
          // object's id; its geometry is scaled on a duplicate, as in the case above.
          attr.RuntimeId = null;
          attr.Geometry = attr.Geometry.DuplicateGeometry().Transform(Rhino.Geometry.Transform.Scale(Rhino.Geometry.Point3d.Origin, (double)unitScale));
          newData = new Grasshopper.Rhinoceros.Model.ModelObject(attr);
          break;

        default:
          notSupported = true;
          break;
      }
      if (notSupported)
      {
        // newData still holds the input at this point, so the warning names the input's type.
        AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, "Unit conversion for " + newData.TypeName + " is not supported");
        newData = null;
      }

      var outputIndex = 0;
      // Outputs are written in the same order as the outputs array.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => newData);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => sourceUnitSystem);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => targetUnitSystem);
    }
  }
}
