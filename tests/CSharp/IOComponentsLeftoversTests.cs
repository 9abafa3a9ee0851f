/*
 * Places annotation, clipping, render-material, texture, section, content and data-output
 * components through the shared ComponentDocument helpers, sets or wires their inputs, and solves
 * with NewSolution. Each test then checks outputs, runtime messages, written files or drawn
 * pixels. Tests that use layers, objects or document materials first create a fresh RhinoDoc and
 * make it the active document. Several tests change one input on an already solved component and
 * solve again to reach its error, warning or remark path. Files and folders written to the
 * temporary directory are deleted in finally blocks.
 */
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// Model components of part 032 (IOComponents.gha): annotation styles and their units,
  /// centre marks, leaders, clipping participation, object render materials, texture images and
  /// the unit system's name rule, mesh sections, content details and the data output file, placed
  /// in a document and solved.
  /// </summary>
  public class IOComponentsLeftoversTests
  {
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    const string AnnotationStyleUnits = "{2eccca8b-b190-4eef-9ead-0659ac1ef900}";
    const string ModelAnnotationStyle = "{62f8596e-ad64-4012-91d4-9fde13b96442}";
    const string Centermark = "{413327a1-b01a-4de2-a9f1-71cfdce98e47}";
    const string Leader = "{c9b4ad52-1e01-4317-bbde-3ababcc31bea}";
    const string ObjectsClipped = "{0d3a1006-66d9-4f82-b6ca-5e845599b7a4}";
    const string ObjectRenderMaterial = "{2846E179-728A-4146-B0CE-A33E7D591873}";
    const string UnitSystemComponent = "{C14E5CC8-AA4E-48EC-B95B-39F96DD36D79}";
    const string ContentViewer = "{cb8a2956-f62c-47d7-8fc2-046f58a54c18}";
    const string TextureEvaluator = "{9834dbb0-5d3c-4c50-ae4f-2b52097b949d}";
    const string ExportTextureAsImage = "{e5533f6d-ccd4-409f-b53c-53c1599a9564}";
    const string ExtractSections = "{c7126fa6-0285-4258-b61d-b0c0174cfeaf}";
    const string ContentDetails = "{ed9fbfde-1a0d-4469-a03f-feb54ac3e5cf}";
    const string DataOutput = "{DCD23728-8E0E-4241-94B3-7CC3985031DD}";
    /// <summary>
    /// BlockDefinition is the same id as ModelBlockDefinition in the file tests; with
    /// BlockInstance, it builds the nested blocks for the section test.
    /// </summary>
    const string BlockDefinition = "{eacece94-a2fa-4c51-9461-2baa582bc403}";
    const string BlockInstance = "{6354d626-df14-488d-885d-ed51b2efe97f}";
    const string AnnotationStyleArrows = "{169fee80-074f-4b6a-9e60-cde26129d10b}";

    [Fact]
    public void AnnotationUnitsMergeOverridesAndRejectAnUnknownFormat()
    {
      var c = PlaceAll(AnnotationStyleUnits);
      // A resolution of -3 is read back as 0, while the fraction scale 70 and the prefix L= come
      // back as given.
      Set(c, Input(c, "Linear Resolution"), -3);
      Set(c, Input(c, "Fraction Height Scale"), 70.0);
      Set(c, Input(c, "Prefix"), "L=");
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.IsType<Grasshopper.Rhinoceros.Annotations.AnnotationUnitsSettings>(c.Params.Output[0].VolatileData.AllData(true).Single());
      Assert.Equal(0, (int)Output(c, "Linear Resolution"));
      Assert.Equal(70.0, (double)Output(c, "Fraction Height Scale"), 9);
      Assert.Equal("L=", Output(c, "Prefix").ToString());

      // 42 matches no length units format, so the component errors and output 0 stays empty: no
      // settings value is made.
      Set(c, Input(c, "Length Units Format"), 42);
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("'42' is not a valid length units format value", Messages(c, GH_RuntimeMessageLevel.Error));
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void AnnotationStyleIsBuiltFromANameAndItsSettings()
    {
      var units = PlaceAll(AnnotationStyleUnits);
      Set(units, Input(units, "Prefix"), "R");
      var style = PlaceAll(ModelAnnotationStyle, units.OnPingDocument());
      Set(style, Input(style, "Name"), "Metric");
      Set(style, Input(style, "Scale"), 2.0);
      // The units output is added as a source of the style's Units Settings input directly. Its
      // prefix R then appears in the style's attributes as LengthPrefix.
      style.Params.Input[Input(style, "Units Settings")].AddSource(units.Params.Output[0]);
      style.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(style));
      var result = (Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle)style.Params.Output[0].VolatileData.AllData(true).Single();
      Assert.Equal("Metric", result.Name.ToString());
      Assert.Equal(2.0, result.DimensionScale.Value, 9);
      Assert.Equal("R", result.UnitsSettings.ToAttributes().LengthPrefix);

      // A newline in the name is refused, and the error leaves output 0 empty.
      Set(style, Input(style, "Name"), "bad\nname");
      style.OnPingDocument().NewSolution(false);
      Assert.Contains("is not a valid annotation style name", Messages(style, GH_RuntimeMessageLevel.Error));
      Assert.Empty(Values(style, 0));
    }

    [Fact]
    public void AnnotationArrowIsTakenByTheLabelItIsShownWith()
    {
      var c = PlaceAll(AnnotationStyleArrows);
      // The arrow is given by its display label; the component maps that text to the DatumTriangle
      // arrow type.
      Set(c, Input(c, "Arrow 1"), new GH_String("(Datum Arrow)"));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      var arrow = (Grasshopper.Rhinoceros.Annotations.AnnotationArrow)Output(c, "Arrow 1");
      Assert.NotNull(arrow);
      Assert.Equal(Rhino.DocObjects.DimensionStyle.ArrowType.DatumTriangle, arrow.ArrowType);
    }

    [Fact]
    public void AnnotationArrowSettingsOfAStyleLeaveTheClippingArrowsItDoesNotOverrideUnset()
    {
      // The style has a ParentId and only its ArrowLength changed to 3. The settings built from it
      // give an arrow size of 3, and the clipping-arrow outputs stay null.
      var style = new Rhino.DocObjects.DimensionStyle { ParentId = System.Guid.NewGuid() };
      style.ArrowLength = 3.0;
      var settings = new Grasshopper.Kernel.Parameters.Param_GenericObject();
      // A generic parameter holds a ready-made AnnotationArrowSettings value as persistent data,
      // so it can be fed into the component.
      settings.PersistentData.Append(new Grasshopper.Rhinoceros.Annotations.AnnotationArrowSettings(style));
      var c = PlaceAll(AnnotationStyleArrows);
      c.OnPingDocument().AddObject(settings, false);
      c.Params.Input[Input(c, "Arrow Settings")].AddSource(settings);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal(3.0, (double)Output(c, "Arrow Size"), 9);
      Assert.Null(Output(c, "Clipping Arrow 1"));
      Assert.Null(Output(c, "Clipping Arrow Size"));
    }

    [Fact]
    public void AnnotationSettingsOfDifferentKindsAreUnequal()
    {
      var arrows = new Grasshopper.Rhinoceros.Annotations.AnnotationArrowSettings();
      var leaders = new Grasshopper.Rhinoceros.Annotations.AnnotationLeaderSettings();
      // Equality is checked in both directions, because each call runs the Equals of the object on
      // its left.
      Assert.False(arrows.Equals(leaders));
      Assert.False(leaders.Equals(arrows));
    }

    [Fact]
    public void CentermarkFindsTheCentreOfAnEllipse()
    {
      // An ellipse centred at (1, 2, 0) with radii 4 and 2 is converted to NURBS, so the centre
      // has to be found from the curve itself.
      var ellipse = new Ellipse(new Plane(new Point3d(1, 2, 0), Vector3d.ZAxis), 4, 2);
      var c = PlaceAll(Centermark);
      Set(c, Input(c, "Curve"), new GH_Curve(ellipse.ToNurbsCurve()));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal(new Point3d(1, 2, 0), (Point3d)Output(c, "Center Point"));
      // An ellipse has no single radius.
      Assert.Null(Output(c, "Radius"));

      // A straight curve has no centre: a remark, no mark.
      Set(c, Input(c, "Curve"), new GH_Curve(new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0) })));
      // The polyline bends at a right angle. The result is a remark, not an error, and the message
      // text is matched exactly as the component writes it.
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("Failed to found a curve center", Messages(c, GH_RuntimeMessageLevel.Remark));
    }

    [Fact]
    public void LeaderFollowsAPolylineWithStraightSegments()
    {
      var points = new[] { new Point3d(0, 0, 0), new Point3d(2, 1, 0), new Point3d(5, 1, 0) };
      var c = PlaceAll(Leader);
      Set(c, Input(c, "Curve"), new GH_Curve(new PolylineCurve(points)));
      Set(c, Input(c, "Text"), "Door");
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      var leader = (Rhino.Geometry.Leader)((IGH_Goo)c.Params.Output[0].VolatileData.AllData(true).Single()).ScriptVariable();
      // The leader keeps the polyline style instead of being smoothed.
      Assert.Equal(Rhino.DocObjects.DimensionStyle.LeaderCurveStyle.Polyline, leader.LeaderCurveStyle);
      var expected = points.Select(p => p.ToString());
      // Vertices are rounded to 9 decimals and compared as strings, so tiny floating-point noise
      // cannot break the match with (0,0,0), (2,1,0) and (5,1,0).
      Assert.Equal(expected, leader.Points3D.Select(p => new Point3d(System.Math.Round(p.X, 9), System.Math.Round(p.Y, 9), System.Math.Round(p.Z, 9)).ToString()));
      Assert.Equal("Door", Output(c, "Text").ToString());
    }

    [Fact]
    public void ObjectsClippedKeepsTheLayersAClippingPlaneExcludes()
    {
      var doc = new Rhino.RhinoDoc();
      // The new document is made active before the layer is created and looked up. The ModelLayer
      // holds only the layer's id.
      Rhino.RhinoDoc.ActiveDoc = doc;
      doc.Layers.Add("Furniture", System.Drawing.Color.Black);
      var layer = new Grasshopper.Rhinoceros.Model.ModelLayer(doc.Layers.FindName("Furniture").Id);
      var c = PlaceAll(ObjectsClipped);
      // Filter 2 is echoed back and the layer passes through with its path Furniture. Filter 7
      // lies outside the accepted values and gives an error.
      Set(c, Input(c, "Clip Filter"), 2);
      Set(c, Input(c, "Layers"), layer);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal(2, System.Convert.ToInt32(Output(c, "Clip Filter")));
      Assert.Equal("Furniture", ((Grasshopper.Rhinoceros.ModelContent)c.Params.Output[c.Params.IndexOfOutputParam("Layers")].VolatileData.AllData(true).Single()).Path.ToString());

      Set(c, Input(c, "Clip Filter"), 7);
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("'7' is not a valid clipping filter value", Messages(c, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void ObjectsClippedKeepsTheStoredObjectsWhenOnlyLayersAreGiven()
    {
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      var id = doc.Objects.AddPoint(new Point3d(1, 2, 3));
      doc.Layers.Add("Furniture", System.Drawing.Color.Black);
      // first holds the point object and filter 1. second takes first's clipping plane through the
      // wire and adds only a layer.
      var first = PlaceAll(ObjectsClipped);
      Set(first, Input(first, "Clip Filter"), 1);
      Set(first, Input(first, "Objects"), Grasshopper.Rhinoceros.ModelContent.FromId(doc, id));
      var second = PlaceAll(ObjectsClipped, first.OnPingDocument());
      Wire(second, "Clipping Plane", first);
      Set(second, Input(second, "Layers"), new Grasshopper.Rhinoceros.Model.ModelLayer(doc.Layers.FindName("Furniture").Id));
      first.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(second));
      // The object id set on first still reaches second's Objects output, next to the new layer.
      Assert.Equal(id, ((Grasshopper.Rhinoceros.Model.ModelObject)second.Params.Output[second.Params.IndexOfOutputParam("Objects")].VolatileData.AllData(true).Single()).Id);
      Assert.Equal("Furniture", ((Grasshopper.Rhinoceros.ModelContent)second.Params.Output[second.Params.IndexOfOutputParam("Layers")].VolatileData.AllData(true).Single()).Path.ToString());
    }

    [Fact]
    public void ObjectRenderMaterialTakesASourceAndIgnoresAnUnknownOne()
    {
      var c = PlaceAll(ObjectRenderMaterial);
      // Code 0 maps to MaterialFromLayer, whose integer value in RhinoCommon is also 0.
      Set(c, Input(c, "Source"), 0);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal((int)Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer, System.Convert.ToInt32(Output(c, "Source")));
      Assert.IsAssignableFrom<Grasshopper.Rhinoceros.Render.ObjectRenderMaterial>(c.Params.Output[0].VolatileData.AllData(true).Single());

      // The value keeps its default source for a code no source has.
      Set(c, Input(c, "Source"), 9);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal((int)Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer, System.Convert.ToInt32(Output(c, "Source")));
    }

    [Fact]
    public void ContentViewerShowsANumberAndAPlainMaterialPreview()
    {
      var doc = new GH_Document { Enabled = true };
      // The viewer is emitted by id and cast to its own type, because the test later reaches into
      // its attributes to draw it.
      var viewer = (IOComponents.ContentViewers.ContentViewer)Grasshopper.Instances.ComponentServer.EmitObject(new System.Guid(ContentViewer));
      var source = new Grasshopper.Kernel.Parameters.Param_GenericObject();
      source.PersistentData.Append(new GH_Number(2.5));
      doc.AddObject(source, false);
      doc.AddObject(viewer, false);
      viewer.AddSource(source);
      doc.NewSolution(false);
      // The number appears in the viewer's Message text.
      Assert.Contains("2.5", viewer.Message);

      // A material is previewed as a plain image of its colour.
      var material = new Rhino.DocObjects.Material { DiffuseColor = System.Drawing.Color.FromArgb(255, 200, 30, 40) };
      // The source is emptied and refilled. ExpireSolution on the source then makes the next
      // NewSolution recompute the viewer with the material.
      source.PersistentData.Clear();
      var model = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = model;
      var renderMaterial = Rhino.Render.RenderMaterial.CreateBasicMaterial(material);
      renderMaterial.Name = "Brick";
      // The material is added to a fresh RhinoDoc, made active, before being wrapped as a
      // ModelRenderMaterial.
      model.RenderMaterials.Add(renderMaterial);
      source.PersistentData.Append(new Grasshopper.Rhinoceros.Render.ModelRenderMaterial(renderMaterial));
      source.ExpireSolution(false);
      doc.NewSolution(false);
      using (var bitmap = new System.Drawing.Bitmap(64, 64))
      {
        using (var g = System.Drawing.Graphics.FromImage(bitmap))
          ((IOComponents.ContentViewers.ContentViewerAttributes)viewer.Attributes).RenderContent(g, new System.Drawing.RectangleF(0, 0, 64, 64), 255);
        Assert.Equal(material.DiffuseColor.ToArgb(), bitmap.GetPixel(32, 32).ToArgb());
      }
    }

    [Fact]
    public void TextureIsSampledAndSavedAsAnImage()
    {
      var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "IOComponentsLeftovers-" + System.Guid.NewGuid().ToString("N"));
      System.IO.Directory.CreateDirectory(folder);
      try
      {
        // Left half red, right half blue.
        var file = System.IO.Path.Combine(folder, "halves.png");
        using (var image = new System.Drawing.Bitmap(2, 1))
        {
          image.SetPixel(0, 0, System.Drawing.Color.Red);
          image.SetPixel(1, 0, System.Drawing.Color.Blue);
          image.Save(file, System.Drawing.Imaging.ImageFormat.Png);
        }
        var texture = new Grasshopper.Rhinoceros.Render.ModelRenderTexture(Rhino.Render.RenderTexture.NewBitmapTexture(file, null));

        var evaluate = PlaceAll(TextureEvaluator);
        Set(evaluate, Input(evaluate, "Texture"), texture);
        // Two UVW samples: u 0.25 falls on the left pixel and u 0.75 on the right. Red should
        // therefore be high then low and blue the reverse, checked against thresholds of 0.9 and
        // 0.1 rather than exact values.
        Set(evaluate, Input(evaluate, "UVW"), new Point3d(0.25, 0.5, 0), new Point3d(0.75, 0.5, 0));
        evaluate.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(evaluate));
        var reds = Values(evaluate, evaluate.Params.IndexOfOutputParam("Red")).Select(System.Convert.ToDouble).ToArray();
        var blues = Values(evaluate, evaluate.Params.IndexOfOutputParam("Blue")).Select(System.Convert.ToDouble).ToArray();
        Assert.True(reds[0] > 0.9 && blues[0] < 0.1 && reds[1] < 0.1 && blues[1] > 0.9);

        var save = PlaceAll(ExportTextureAsImage);
        var target = System.IO.Path.Combine(folder, "copy.png");
        Set(save, Input(save, "Texture"), texture);
        Set(save, Input(save, "File Path"), target);
        // The image is saved at 8 by 4. Column 1 lies in the left half (columns 0 to 3) and column
        // 6 in the right half (4 to 7), so row 2 reads red and then blue.
        Set(save, Input(save, "Width"), 8);
        Set(save, Input(save, "Height"), 4);
        Set(save, Input(save, "Export"), true);
        save.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(save));
        Assert.True((bool)Output(save, "Exported"));
        using (var copy = new System.Drawing.Bitmap(target))
        {
          Assert.Equal(new System.Drawing.Size(8, 4), copy.Size);
          Assert.Equal(System.Drawing.Color.Red.ToArgb(), copy.GetPixel(1, 2).ToArgb());
          Assert.Equal(System.Drawing.Color.Blue.ToArgb(), copy.GetPixel(6, 2).ToArgb());
        }

        // A file that is there already stays unless overwriting is asked for.
        save.Params.Input[Input(save, "Export")].ExpireSolution(false);
        // Expiring only Export reruns the save on the same path, which is now taken, and no
        // Overwrite input has been set.
        save.OnPingDocument().NewSolution(false);
        Assert.Contains("already exists", Messages(save, GH_RuntimeMessageLevel.Warning));
      }
      finally
      {
        System.IO.Directory.Delete(folder, true);
      }
    }

    [Fact]
    public void ExtractSectionsCutsAMeshAndRejectsAnotherSectioner()
    {
      var c = PlaceAll(ExtractSections);
      var plane = new Plane(new Point3d(0, 0, 1), Vector3d.ZAxis);
      Set(c, Input(c, "Clipping Plane"), new GH_ClippingPlane(new ClippingPlaneSurface(plane)));
      // The box is 4 by 2 by 3. The plane at z = 1 cuts it in a 4 by 2 rectangle, so the section
      // is a closed curve of length 2 × (4 + 2) = 12.
      Set(c, Input(c, "Objects"), new GH_Mesh(Mesh.CreateFromBox(new Box(Plane.WorldXY, new Interval(0, 4), new Interval(0, 2), new Interval(0, 3)), 2, 2, 2)));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      // The object's geometry is the kernel's own (a friend member of its libraries).
      var section = (Grasshopper.Rhinoceros.Model.ModelObject)Values(c, 0).Single();
      // Geometry is a non-public property read by reflection. If no such property exists,
      // GetProperty returns null and GetValue throws.
      var geometry = (IGH_Goo)typeof(Grasshopper.Rhinoceros.Model.ModelObject).GetProperty("Geometry", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(section);
      var curve = geometry.ScriptVariable() as Curve;
      Assert.NotNull(curve);
      Assert.True(curve.IsClosed);
      Assert.Equal(12.0, curve.GetLength(), 6);

      // A point given as the clipping plane gives an error.
      Set(c, Input(c, "Clipping Plane"), new GH_Point(new Point3d(0, 0, 1)));
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("Invalid clipping plane", Messages(c, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void ExtractSectionsPlacesTheCutOfANestedBlockOnce()
    {
      // A box in a block moved 10 along X, that instance in a block moved 20 along Y.
      var inner = PlaceAll(BlockDefinition);
      // This is the same 4 by 2 by 3 box, cut by the same plane at z = 1 as in the test above.
      Set(inner, Input(inner, "Objects"), new GH_Mesh(Mesh.CreateFromBox(new Box(Plane.WorldXY, new Interval(0, 4), new Interval(0, 2), new Interval(0, 3)), 2, 2, 2)));
      Set(inner, Input(inner, "Name"), "Inner");
      var a = PlaceAll(BlockInstance, inner.OnPingDocument());
      Wire(a, "Block Definition", inner);
      Set(a, Input(a, "Transform"), new GH_Transform(Transform.Translation(10, 0, 0)));
      var outer = PlaceAll(BlockDefinition, inner.OnPingDocument());
      Wire(outer, "Objects", a);
      Set(outer, Input(outer, "Name"), "Outer");
      var b = PlaceAll(BlockInstance, inner.OnPingDocument());
      Wire(b, "Block Definition", outer);
      Set(b, Input(b, "Transform"), new GH_Transform(Transform.Translation(0, 20, 0)));
      var c = PlaceAll(ExtractSections, inner.OnPingDocument());
      Set(c, Input(c, "Clipping Plane"), new GH_ClippingPlane(new ClippingPlaneSurface(new Plane(new Point3d(0, 0, 1), Vector3d.ZAxis))));
      Wire(c, "Objects", b);
      inner.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(a) + Problems(b) + Problems(c));
      var section = (Grasshopper.Rhinoceros.Model.ModelObject)Values(c, 0).Single();
      var geometry = (IGH_Goo)typeof(Grasshopper.Rhinoceros.Model.ModelObject).GetProperty("Geometry", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(section);
      // The lowest corner of the cut is the box's (0, 0, 1), moved 10 along X by the inner
      // instance and 20 along Y by the outer one: (10, 20, 1). Single also requires exactly one
      // section, not one per block level.
      Assert.Equal(new Point3d(10, 20, 1), ((Curve)geometry.ScriptVariable()).GetBoundingBox(true).Min);
    }

    [Fact]
    public void ContentDetailsTellsTheIdPathAndCacheOfALayer()
    {
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      doc.Layers.Add("Walls", System.Drawing.Color.Black);
      var id = doc.Layers.FindName("Walls").Id;
      var c = PlaceAll(ContentDetails);
      // Input 0 takes the content, here a layer known only by its id.
      Set(c, 0, new Grasshopper.Rhinoceros.Model.ModelLayer(id));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal(id, (System.Guid)Output(c, "Id"));
      Assert.Equal("Walls", Output(c, "Path").ToString());
      // A layer just created in the document reports Cached as false.
      Assert.False((bool)Output(c, "Cached"));
      Assert.Equal("Walls", ((Grasshopper.Rhinoceros.ModelContent)Output(c, "Content")).Path.ToString());
    }

    [Fact]
    public void DataOutputWritesNamedTreesToItsFile()
    {
      var c = Place(DataOutput);
      // The nickname A becomes the tree's Name in the written archive.
      c.Params.Input[0].NickName = "A";
      Set(c, 0, 1.5, 2.5);
      c.OnPingDocument().NewSolution(false);
      // With no Destination set, the component only warns and writes nothing to check.
      Assert.Contains("No destination file has been specified", Messages(c, GH_RuntimeMessageLevel.Warning));

      var path = System.IO.Path.GetTempFileName();
      try
      {
        // Destination is set by reflection on the runtime type. The input is then expired so that
        // the next solution runs again and writes the file.
        c.GetType().GetProperty("Destination").SetValue(c, path);
        c.Params.Input[0].ExpireSolution(false);
        c.OnPingDocument().NewSolution(false);
        Assert.Equal("", Problems(c));
        var archive = new GH_IO.Serialization.GH_Archive();
        // The file is read back as a binary GH_Archive. Its Data chunk counts one tree, named A,
        // whose Structure chunk holds the two numbers 1.5 and 2.5.
        Assert.True(archive.Deserialize_Binary(System.IO.File.ReadAllBytes(path)));
        var data = archive.GetRootNode.FindChunk("Data");
        Assert.Equal(1, data.GetInt32("TreeCount"));
        Assert.Equal("A", data.FindChunk("Tree", 0).GetString("Name"));
        var tree = new Grasshopper.Kernel.Data.GH_Structure<IGH_Goo>();
        Assert.True(tree.Read(data.FindChunk("Tree", 0).FindChunk("Structure")));
        Assert.Equal(2, tree.DataCount);
      }
      finally
      {
        System.IO.File.Delete(path);
      }
    }

    [Fact]
    public void UnitSystemDropsTheNameWhenOnlyAFactorIsGiven()
    {
      var c = PlaceAll(UnitSystemComponent);
      var cubits = new ModelUnitSystem.Value(Rhino.UnitSystem.CustomUnitSystem, "Cubits", 0.45);
      Set(c, Input(c, "Unit System"), new ModelUnitSystem(cubits));
      // Cubits is a custom unit of 0.45 m. A factor of 2 with no name gives 2 × 0.45 = 0.9 m, and
      // the Name output is null.
      Set(c, Input(c, "Factor"), 2.0);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Null(Output(c, "Name"));
      Assert.Equal(0.9, (double)Output(c, "Meters"), 9);

      // Giving a name along with the factor keeps that name on the output.
      Set(c, Input(c, "Name"), "Double cubits");
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("Double cubits", Output(c, "Name").ToString());
    }
  }
}
