/*
 * Checks the document's default light, which is not stored in the light table. It reads the light,
 * prints its settings and layer and material indices, then checks three things: the light has
 * index -1, its id is Guid.Empty, and reading DefaultLight again leaves the table count unchanged.
 * Every failed check prints its own line, and the command returns Failure if any check fails.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestBillDefaultLight : Command
  {

    public override string EnglishName => "TestBillDefaultLight";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var defaultLight = doc.Lights.DefaultLight;
      // Stop at once if DefaultLight or its geometry is null, since every later check reads that
      // geometry.
      if (defaultLight == null)
      {
        RhinoApp.WriteLine("DefaultLight FAILED: returned null");
        return Result.Failure;
      }

      var light = defaultLight.LightGeometry;
      if (light == null)
      {
        RhinoApp.WriteLine("DefaultLight FAILED: no light geometry");
        return Result.Failure;
      }

      RhinoApp.WriteLine($"Default light: style {light.LightStyle}, enabled {light.IsEnabled}, direction {light.Direction}, intensity {light.Intensity}, diffuse {light.Diffuse}");
      RhinoApp.WriteLine($"Attributes: layer index {defaultLight.Attributes.LayerIndex}, material index {defaultLight.Attributes.MaterialIndex}");

      bool success = true;
      // A light that is not in the table has no slot and no object id, so -1 and Guid.Empty are
      // the expected values.
      if (light.LightIndex != -1)
      {
        RhinoApp.WriteLine($"FAILED: expected light index -1, got {light.LightIndex}");
        success = false;
      }
      if (light.Id != Guid.Empty)
      {
        RhinoApp.WriteLine($"FAILED: expected nil light id, got {light.Id}");
        success = false;
      }

      // The second read of DefaultLight is kept only for its side effect: the table count must be
      // the same before and after it.
      int countBefore = doc.Lights.Count;
      var defaultLight2 = doc.Lights.DefaultLight;
      if (doc.Lights.Count != countBefore)
      {
        RhinoApp.WriteLine($"FAILED: table count changed from {countBefore} to {doc.Lights.Count}");
        success = false;
      }

      RhinoApp.WriteLine(success ? "DefaultLight Success" : "DefaultLight FAILED");

      return success ? Result.Success : Result.Failure;
    }
  }
}
