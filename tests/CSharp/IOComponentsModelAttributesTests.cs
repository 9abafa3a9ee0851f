/*
 * Places each unit and model-attribute component in a Grasshopper document, sets its inputs by
 * parameter name, runs NewSolution(false) on the owning document and then checks output values and
 * runtime messages. Every test keeps that order, because outputs are read only after the solution
 * has filled them. Output reads one named output parameter. Comparing the joined error and warning
 * text with an empty string asserts that neither level reported anything.
 */
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The model-attribute components of part 032 (IOComponents.gha) that stand only in
  /// ModelAttributes/: unit conversion and unit systems, placed in a document and solved.
  /// </summary>
  public class IOComponentsModelAttributesTests
  {
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    /// <summary>
    /// Component identifiers that PlaceAll takes; each test places the component it solves by one
    /// of these.
    /// </summary>
    const string ConvertUnits = "{A3A15B59-10F5-4625-8086-7D36F90E7C3C}";
    const string UnitSystemComponent = "{C14E5CC8-AA4E-48EC-B95B-39F96DD36D79}";
    const string ContentIdentity = "{F03F9435-810E-4AFA-8A9B-ED4132554730}";
    const string ElementUserText = "{3da3fd40-b2fb-483c-8d1a-1b557eba66cd}";

    /// <summary>
    /// Single throws unless the named output holds exactly one value, so every use also asserts
    /// that the component produced exactly one item there.
    /// </summary>
    static object Output(IGH_Component c, string name) => Values(c, c.Params.IndexOfOutputParam(name)).Single();

    [Fact]
    public void ConvertUnitsTurnsMillimetresIntoMetres()
    {
      var c = PlaceAll(ConvertUnits);
      // 2500 millimetres is 2500 / 1000 = 2.5 metres, which is checked to 9 decimal places.
      Set(c, Input(c, "Data"), 2500.0);
      Set(c, Input(c, "Source"), new ModelUnitSystem(ModelUnitSystem.Value.Millimeters));
      Set(c, Input(c, "Target"), new ModelUnitSystem(ModelUnitSystem.Value.Meters));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Equal(2.5, (double)Values(c, 0).Single(), 9);
    }

    [Fact]
    public void ConvertUnitsScalesASphereWithItsSurface()
    {
      // A sphere of radius 1 about (5, 0, 0) from feet to inches: area 144 * 4 pi about (60, 0, 0); the input stays.
      var sphere = new Grasshopper.Kernel.Types.GH_Surface(new Rhino.Geometry.Sphere(new Rhino.Geometry.Point3d(5, 0, 0), 1).ToRevSurface());
      var c = PlaceAll(ConvertUnits);
      Set(c, Input(c, "Data"), sphere);
      Set(c, Input(c, "Source"), new ModelUnitSystem(ModelUnitSystem.Value.Feet));
      Set(c, Input(c, "Target"), new ModelUnitSystem(ModelUnitSystem.Value.Inches));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      // The converted surface is read back as a Brep. Its area and centroid then show the scaling
      // of 12 per axis.
      var area = Rhino.Geometry.AreaMassProperties.Compute((Rhino.Geometry.Brep)Values(c, 0).Single());
      Assert.Equal(4 * System.Math.PI, area.Area / 144, 4);
      Assert.Equal(60.0, area.Centroid.X, 4);
      Assert.Equal(4 * System.Math.PI, Rhino.Geometry.AreaMassProperties.Compute(sphere.Value).Area, 4);
    }

    [Fact]
    public void UnitSystemScalesFeetByAFactor()
    {
      var c = PlaceAll(UnitSystemComponent);
      Set(c, Input(c, "Unit System"), new ModelUnitSystem(ModelUnitSystem.Value.Feet));
      Set(c, Input(c, "Factor"), 2.0);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      // Two feet make a unit of 2 × 0.3048 = 0.6096 metres, which the Meters output reports.
      Assert.Equal(0.6096, (double)Output(c, "Meters"), 9);
    }

    [Fact]
    public void ContentIdentityRenamesALayerAndSplitsItsTags()
    {
      var c = PlaceAll(ContentIdentity);
      var layer = new Grasshopper.Rhinoceros.Model.ModelLayer(new Grasshopper.Rhinoceros.Model.ModelLayer.Attributes { Path = "Walls" });
      Set(c, Input(c, "Content"), layer);
      Set(c, Input(c, "Parent"), "Site::Block");
      Set(c, Input(c, "Name"), "Doors");
      // The two tags go in as separate items, and the Tags output returns them in the same order.
      Set(c, Input(c, "Tags"), "wood", "oak");
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      // The new path is the Parent text joined to the Name by "::", so "Site::Block" with "Doors"
      // gives "Site::Block::Doors".
      Assert.Equal("Site::Block::Doors", ((ModelContent)Output(c, "Content")).Path.ToString());
      Assert.Equal("Doors", Output(c, "Name"));
      Assert.Equal(new object[] { "wood", "oak" }, Values(c, c.Params.IndexOfOutputParam("Tags")).ToArray());
      // The input layer still reads "Walls", so the renamed content is a different object from the
      // one passed in.
      Assert.Equal("Walls", layer.Path.ToString());
    }

    [Fact]
    public void ElementUserTextMergesPairsIntoALayer()
    {
      var c = PlaceAll(ElementUserText);
      var attributes = new Grasshopper.Rhinoceros.Model.ModelLayer.Attributes { Path = "Walls" };
      // A pair already stored on the layer, so the test can show that new pairs are added to it
      // and don't replace it.
      attributes.UserText = new ModelUserText(new System.Collections.Generic.Dictionary<string, string> { { "fire", "F30" } });
      Set(c, Input(c, "Content"), new Grasshopper.Rhinoceros.Model.ModelLayer(attributes));
      Set(c, Input(c, "Keys"), "load", "use");
      // One value serves two keys. The output pairs load and use with the same "5kN", after the
      // existing fire/F30 pair.
      Set(c, Input(c, "Values"), "5kN");
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Equal(new object[] { "fire", "load", "use" }, Values(c, c.Params.IndexOfOutputParam("Keys")).ToArray());
      Assert.Equal(new object[] { "F30", "5kN", "5kN" }, Values(c, c.Params.IndexOfOutputParam("Values")).ToArray());
    }

    [Fact]
    public void ConvertUnitsWarnsOnTextThatIsNoNumber()
    {
      var c = PlaceAll(ConvertUnits);
      Set(c, Input(c, "Data"), "wide");
      Set(c, Input(c, "Source"), new ModelUnitSystem(ModelUnitSystem.Value.Millimeters));
      Set(c, Input(c, "Target"), new ModelUnitSystem(ModelUnitSystem.Value.Meters));
      c.OnPingDocument().NewSolution(false);
      // Text that is no number gives a warning instead of an error, and nothing reaches the
      // output.
      Assert.Contains("is not supported", Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void ConvertUnitsReadsEmptyUnitSystemsAsModelUnits()
    {
      var c = PlaceAll(ConvertUnits);
      Set(c, Input(c, "Data"), 2.5);
      // Both unit-system inputs are removed. VariableParameterMaintenance then updates the
      // component's parameter layout before solving.
      c.Params.UnregisterInputParameter(c.Params.Input[Input(c, "Source")]);
      c.Params.UnregisterInputParameter(c.Params.Input[Input(c, "Target")]);
      ((IGH_VariableParameterComponent)c).VariableParameterMaintenance();
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      // With no units on either side the value passes through as 2.5, so the missing source and
      // target act alike.
      Assert.Equal(2.5, (double)Values(c, 0).Single(), 9);
    }
  }
}
