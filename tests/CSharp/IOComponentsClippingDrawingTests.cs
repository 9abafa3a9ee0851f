using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The clipping drawing components of part 032 (IOComponents.gha): the drawing settings, the
  /// drawing of a clipping plane as a block instance, and the slices of objects by a clipping
  /// plane, placed in a document and solved.
  /// </summary>
  public class IOComponentsClippingDrawingTests
  {
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    const string DrawingSettings = "{bfa2f8ef-3014-44f9-afa7-39130a7b76a1}";
    const string CreateDrawing = "{441f6e4d-0e6c-4314-89fb-de472fae58c4}";
    const string ExtractSlices = "{dae44689-2a6c-4205-a02e-1be384f08f9f}";

    /// <summary>The kernel's geometry of a model object (a friend member of its libraries).</summary>
    static IGH_Goo GeometryOf(Grasshopper.Rhinoceros.Model.ModelObject obj) =>
      (IGH_Goo)typeof(Grasshopper.Rhinoceros.Model.ModelObject).GetProperty("Geometry", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(obj);

    /// <summary>A 4 x 2 x 3 box standing on the world XY plane, and a clipping plane cutting it at height 1 (keeping what lies below).</summary>
    static readonly Brep Block = new Box(Plane.WorldXY, new Interval(0, 4), new Interval(0, 2), new Interval(0, 3)).ToBrep();
    static GH_ClippingPlane Cutter() => new GH_ClippingPlane(new ClippingPlaneSurface(new Plane(new Point3d(0, 0, 1), Vector3d.ZAxis), new Interval(-1, 5), new Interval(-1, 3)));

    [Fact]
    public void SettingsOverrideTheirBaseAndRejectAnUnknownLabelStyle()
    {
      var c = PlaceAll(DrawingSettings);
      Set(c, Input(c, "Attributes Source"), 2);
      Set(c, Input(c, "Label Style"), 2);
      Set(c, Input(c, "Hidden"), false);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      var settings = (Grasshopper.Rhinoceros.Drafting.ClippingDrawingSettings)c.Params.Output[0].VolatileData.AllData(true).Single();
      Assert.Equal(Grasshopper.Rhinoceros.Drafting.ClippingDrawingSettings.AttributeSource.ByInputObjects, settings.AttributesSource);
      Assert.Equal(Rhino.DocObjects.SectionLabelStyle.TextBlock, settings.LabelStyle);
      Assert.Equal(2, System.Convert.ToInt32(Output(c, "Attributes Source")));
      Assert.False((bool)Output(c, "Hidden"));
      // Values not given stay unset.
      Assert.Null(Output(c, "Dots"));

      Set(c, Input(c, "Label Style"), 9);
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("'9' is not a valid label style value", Messages(c, GH_RuntimeMessageLevel.Error));
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void DrawingOfAClippingPlaneHoldsTheSectionAndTheBackgroundInABlock()
    {
      var c = PlaceAll(CreateDrawing);
      Set(c, Input(c, "Clipping Plane"), Cutter());
      Set(c, Input(c, "Name"), "Plan A");
      Set(c, Input(c, "Objects"), new GH_Brep(Block));
      Set(c, Input(c, "Update"), true);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));

      var drawing = (Grasshopper.Rhinoceros.Model.ModelObject)Values(c, 0).Single();
      var block = Assert.IsType<GH_InstanceReference>(GeometryOf(drawing));
      Assert.Equal("Plan A", block.InstanceDefinition.Name.ToString());
      var parts = block.InstanceDefinition.Objects.GroupBy(o => o.Layer.Path.ToString()).ToDictionary(g => g.Key, g => g.ToList());

      // The section: the box's outline at height 1, a closed 12-unit curve, hatched (the default).
      var section = (Curve)GeometryOf(parts["Clipping Drawings::Section::Curves"].Single()).ScriptVariable();
      Assert.True(section.IsClosed);
      Assert.Equal(12.0, section.GetLength(), 6);
      Assert.True(parts.ContainsKey("Clipping Drawings::Background::Parallel::Visible"));
      // The dot label is made on its own layer.
      Assert.IsType<GH_TextDot>(GeometryOf(parts["Clipping Drawings::Label"].Single()));
      // Background edges lie on the plane: the block's pieces are flat.
      foreach (var part in parts["Clipping Drawings::Background::Parallel::Visible"])
        Assert.Equal(0.0, ((GeometryBase)GeometryOf(part).ScriptVariable()).GetBoundingBox(true).Diagonal.Z, 9);
    }

    [Fact]
    public void WiredSettingsAddSectionSurfacesAndTheReflectedPassDropsTheLabel()
    {
      var settings = PlaceAll(DrawingSettings);
      Set(settings, Input(settings, "Section Surface"), true);
      Set(settings, Input(settings, "Label Style"), 0);
      var c = PlaceAll(CreateDrawing, settings.OnPingDocument());
      c.Params.Input[Input(c, "Settings")].AddSource(settings.Params.Output[0]);
      Set(c, Input(c, "Clipping Plane"), Cutter());
      Set(c, Input(c, "Name"), "Plan B");
      Set(c, Input(c, "Objects"), new GH_Brep(Block));
      Set(c, Input(c, "Projection"), 3);
      Set(c, Input(c, "Update"), true);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));

      var block = (GH_InstanceReference)GeometryOf((Grasshopper.Rhinoceros.Model.ModelObject)Values(c, 0).Single());
      var parts = block.InstanceDefinition.Objects.GroupBy(o => o.Layer.Path.ToString()).ToDictionary(g => g.Key, g => g.ToList());
      // The solid's section is filled: the 4 x 2 region.
      Assert.Equal(8.0, ((Brep)GeometryOf(parts["Clipping Drawings::Section::Surfaces"].Single()).ScriptVariable()).GetArea(), 6);
      // Seen from above, the bottom outline; seen back from below the plane (reflected), the top outline.
      Assert.Equal(4, parts["Clipping Drawings::Background::Parallel::Visible"].Count);
      Assert.Equal(4, parts["Clipping Drawings::Background::Reflected::Visible"].Count);
      Assert.False(parts.ContainsKey("Clipping Drawings::Label"));
    }

    [Fact]
    public void DrawingNeedsANameAndAKnownProjectionAndAClippingPlane()
    {
      var c = PlaceAll(CreateDrawing);
      Set(c, Input(c, "Clipping Plane"), Cutter());
      Set(c, Input(c, "Objects"), new GH_Brep(Block));
      Set(c, Input(c, "Update"), true);
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("Assign a name to the clipping plane", Messages(c, GH_RuntimeMessageLevel.Warning));

      Set(c, Input(c, "Name"), "Plan A");
      Set(c, Input(c, "Projection"), 7);
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("'7' is not a valid projection type value", Messages(c, GH_RuntimeMessageLevel.Error));

      Set(c, Input(c, "Projection"), 0);
      Set(c, Input(c, "Clipping Plane"), new GH_Brep(Block));
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("Invalid clipping plane.", Messages(c, GH_RuntimeMessageLevel.Error));
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void SlicesCutTheObjectsAtTheClippingPlane()
    {
      var c = PlaceAll(ExtractSlices);
      Set(c, Input(c, "Clipping Plane"), Cutter());
      Set(c, Input(c, "Objects"), new GH_Brep(Block));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      // A planar slice of the solid: the 4 x 2 region at the plane's height.
      var slice = (Brep)GeometryOf((Grasshopper.Rhinoceros.Model.ModelObject)Values(c, 0).Single()).ScriptVariable();
      Assert.Equal(8.0, slice.GetArea(), 6);
      Assert.Equal(1.0, slice.GetBoundingBox(true).Max.Z, 9);

      // A thickness interval moves the slicing plane to its middle.
      Set(c, Input(c, "Thickness"), new Interval(1, 1));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal(2.0, ((Brep)GeometryOf((Grasshopper.Rhinoceros.Model.ModelObject)Values(c, 0).Single()).ScriptVariable()).GetBoundingBox(true).Max.Z, 9);

      Set(c, Input(c, "Clipping Plane"), new GH_Point(new Point3d(0, 0, 1)));
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("Invalid clipping plane.", Messages(c, GH_RuntimeMessageLevel.Error));
    }
  }
}
