using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The model and IO components of part 032 in documents read back from their saved form, as the
  /// editor has them after opening a file: their inputs are rebuilt from the file.
  /// </summary>
  [Collection("Host commands")]
  public class IOComponentsSavedDocumentTests
  {
    const string ModelLayerComponent = "{b4610792-5911-4b2e-b564-724d9b5b1494}";
    const string ModelObjectComponent = "{d7071c97-bc7f-4966-beba-b7110064eebf}";
    const string BakeContent = "{1FAE4C7A-D84A-4F04-8400-179E13193381}";
    const string QueryModelLayers = "{1778F81A-DBAB-422C-9D84-98A5F6D260FB}";
    const string QueryModelObjects = "{5120229F-167B-48A3-A8F9-21111D9FE4C0}";

    /// <summary>The document read back from its saved form and solved.</summary>
    static GH_Document Solved(GH_Document document)
    {
      var opened = Reopen(document);
      opened.NewSolution(false);
      return opened;
    }

    /// <summary>A Bake Content component with its Bake input added and set, baking what the source gives.</summary>
    static IGH_Component Baking(IGH_Component source)
    {
      var bake = Place(BakeContent, source.OnPingDocument());
      var zui = (IGH_VariableParameterComponent)bake;
      bake.Params.RegisterInputParam(zui.CreateParameter(GH_ParameterSide.Input, 1), 1);
      Set(bake, Input(bake, "Bake"), true);
      Wire(bake, "Content", source);
      return bake;
    }

    [Fact]
    public void BakeOfASavedDocumentPutsNamedColouredPointsOnTheirLayerAndTheHostExportsThem()
    {
      using (var s = new CommandsTests.Session())
      {
        var layer = Place(ModelLayerComponent);
        Set(layer, Input(layer, "Name"), "IO_Layer_A");
        var obj = Place(ModelObjectComponent, layer.OnPingDocument());
        Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3), new Point3d(4, 5, 6));
        Set(obj, Input(obj, "Name"), "PtA", "PtB");
        Wire(obj, "Layer", layer);
        var colours = new Grasshopper.Kernel.Parameters.Param_Colour();
        colours.PersistentData.AppendRange(new[] { new GH_Colour(System.Drawing.Color.Red), new GH_Colour(System.Drawing.Color.Blue) });
        obj.OnPingDocument().AddObject(colours, false);
        obj.Params.Input[Input(obj, "Display")].AddSource(colours);
        var bake = Baking(obj);

        Assert.Equal("", Problems(Opened(Solved(obj.OnPingDocument()), bake)));
        var baked = s.Doc.Objects.OrderBy(x => x.Attributes.Name).ToArray();
        Assert.Equal(new[] { System.Drawing.Color.Red.ToArgb(), System.Drawing.Color.Blue.ToArgb() }, baked.Select(x => x.Attributes.ObjectColor.ToArgb()));

        var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "baked-" + System.Guid.NewGuid().ToString("N") + ".3dm");
        try
        {
          s.Run("-Export " + file);
          var model = Rhino.FileIO.File3dm.Read(file);
          var index = model.AllLayers.Single(x => x.Name == "IO_Layer_A").Index;
          var points = model.Objects.OrderBy(x => x.Attributes.Name).ToArray();
          Assert.Equal(new[] { "PtA", "PtB" }, points.Select(x => x.Attributes.Name));
          Assert.Equal(new[] { new Point3d(1, 2, 3), new Point3d(4, 5, 6) }, points.Select(x => ((Point)x.Geometry).Location));
          Assert.All(points, x => Assert.Equal(index, x.Attributes.LayerIndex));
        }
        finally { System.IO.File.Delete(file); }
      }
    }

    [Fact]
    public void ModelObjectOfASavedDocumentWarnsOfAnInvalidName()
    {
      var obj = Place(ModelObjectComponent);
      Set(obj, Input(obj, "Geometry"), new Point3d(1, 2, 3));
      Set(obj, Input(obj, "Name"), "bad{name}");
      var opened = Opened(Solved(obj.OnPingDocument()), obj);
      Assert.Contains("'bad{name}' is not a valid object name", Messages(opened, GH_RuntimeMessageLevel.Warning));
      Assert.Empty(Values(opened, 0));
    }

    [Fact]
    public void QueriesOfASavedDocumentListTheModelsLayerAndPoints()
    {
      var model = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = model;
      model.Objects.AddPoint(new Point3d(1, 2, 3));
      model.Objects.AddPoint(new Point3d(4, 5, 6));
      var layers = Place(QueryModelLayers);
      var objects = Place(QueryModelObjects, layers.OnPingDocument());
      var opened = Solved(layers.OnPingDocument());

      var found = Opened(opened, layers).Params.Output[0].VolatileData.AllData(true).Cast<ModelContent>();
      Assert.Equal(model.Layers.Select(x => x.FullPath), found.Select(x => x.Path.ToString()));
      var points = Opened(opened, objects).Params.Output[0].VolatileData.AllData(true).Cast<ModelObject>();
      Assert.Equal(model.Objects.Select(x => x.Id).OrderBy(x => x), points.Select(x => x.Id.Value).OrderBy(x => x));
    }
  }
}
