Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Model.Params
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Render
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

''' <summary>
''' The host-facing jobs of part 005: a model object param references objects of the host
''' document into a solution, a solved result is baked into the host document with its layer,
''' colour, material and name, and model objects read and write their objects' properties.
''' </summary>
<Collection("Host document")>
Public Class RhinocerosTests

  ''' <summary>A new document; documents solve only once enabled.</summary>
  Private Shared Function NewDocument() As GH_Document
    Return New GH_Document() With {.Enabled = True}
  End Function

  ''' <summary>A fresh host document, made the active one (referenced data loads from it).</summary>
  Private Shared Function NewHostDocument() As RhinoDoc
    ' The document is made active so that model objects built from an id alone resolve against it.
    Dim doc As New RhinoDoc()
    RhinoDoc.ActiveDoc = doc
    Return doc
  End Function

  <Fact>
  Public Sub ModelObjectParamReferencesHostObjectsIntoTheSolution()
    Dim host As RhinoDoc = NewHostDocument()
    ' The object placed on this red layer named Walls must report Walls as its layer path.
    Dim layerIndex As Integer = host.Layers.Add("Walls", Color.Red)
    Dim attributes As New ObjectAttributes() With {.Name = "Wall A", .LayerIndex = layerIndex}
    Dim id As Guid = host.Objects.AddLine(New Line(0, 0, 0, 10, 0, 0), attributes)

    Dim document As GH_Document = NewDocument()
    Dim objects As New Param_ModelObject()
    ' The param holds only the id, and solving resolves it against the active host document.
    objects.PersistentData.Append(New ModelObject(id))
    document.AddObject(objects, False)
    document.NewSolution(False)

    Dim values = objects.VolatileData.AllData(True).Cast(Of ModelObject)().ToList()
    Assert.Single(values)
    Assert.Equal("Wall A", values(0).Name.ToString())
    Assert.Equal("Walls", values(0).Layer.Path.ToString())
  End Sub

  <Fact>
  Public Sub BakingASolvedModelObjectAddsItWithItsAttributes()
    Dim host As RhinoDoc = NewHostDocument()
    Dim document As GH_Document = NewDocument()
    Dim curves As New Param_Curve()
    ' The line from (0,0,0) to (0,5,0) is 5 long, which is checked after baking.
    curves.PersistentData.Append(New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(0, 5, 0))))
    document.AddObject(curves, False)
    Dim objects As New Param_ModelObject()
    document.AddObject(objects, False)
    ' With the curve param as its source, the model object param converts each incoming curve into
    ' a model object.
    objects.AddSource(curves)
    document.NewSolution(False)

    ' The curve flows in as a model object; its properties are written and it is baked.
    Dim solved = objects.VolatileData.AllData(True).Cast(Of ModelObject)().Single()
    Dim edit As ModelObject.Attributes = solved.ToAttributes()
    edit.Name = "Beam"
    edit.Layer = "Structure"
    ' Setting a colour makes the baked object use its own colour instead of its layer's.
    edit.Display = New ObjectDisplay.Attributes() With {.Color = ModelColor.FromArgb(0, 0, 255)}
    ' An empty entry in the texture mapping list is passed over.
    Dim mapping As Rhino.Render.TextureMapping = Rhino.Render.TextureMapping.CreatePlaneMapping(Plane.WorldXY, New Interval(0, 1), New Interval(0, 1), New Interval(0, 1))
    ' The material is given only by the name Steel through two conversions. The mapping sits
    ' second in the list, and the baked object reports a texture channel of 1 for it.
    edit.Render = New ObjectRender.Attributes() With {.Material = CType(CType("Steel", ModelRenderMaterial.Attributes), ModelRenderMaterial), .TextureMappings = {Nothing, New ModelTextureMapping(mapping)}}
    Dim baked As New Param_ModelObject()
    ' The edited value goes into a second param that is solved before baking.
    baked.PersistentData.Append(CType(edit, ModelObject))
    document.AddObject(baked, False)
    document.NewSolution(False)

    Dim ids As New List(Of Guid)
    ' Baking with attributes creates new host objects and appends their ids to the list.
    baked.BakeGeometry(host, host.CreateDefaultAttributes(), ids)

    Assert.Single(ids)
    Dim rhinoObject As RhinoObject = host.Objects.FindId(ids(0))
    Assert.NotNull(rhinoObject)
    Assert.Equal("Beam", rhinoObject.Attributes.Name)
    ' No layer named Structure existed before the bake, yet the baked object ends up on a layer
    ' with that name.
    Assert.Equal("Structure", host.Layers(rhinoObject.Attributes.LayerIndex).Name)
    Assert.Equal(ObjectColorSource.ColorFromObject, rhinoObject.Attributes.ColorSource)
    Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), rhinoObject.Attributes.ObjectColor.ToArgb())
    Assert.Equal(ObjectMaterialSource.MaterialFromObject, rhinoObject.Attributes.MaterialSource)
    ' Likewise, the material table gains an entry named Steel.
    Assert.Equal("Steel", host.Materials(rhinoObject.Attributes.MaterialIndex).Name)
    Assert.Equal({1}, rhinoObject.GetTextureChannels())
    ' The geometry keeps the curve's length of 5, compared to six decimal places.
    Assert.Equal(5.0, DirectCast(rhinoObject.Geometry, Curve).GetLength(), 6)
  End Sub

  <Fact>
  Public Sub ModelObjectReadsTheHostObjectsPropertiesAndWritesNewOnes()
    Dim host As RhinoDoc = NewHostDocument()
    Dim attributes As New ObjectAttributes() With {
      .Name = "Column",
      .ObjectColor = Color.FromArgb(10, 20, 30),
      .ColorSource = ObjectColorSource.ColorFromObject
    }
    ' The colour 10,20,30 belongs to the object itself, not to its layer.
    Dim id As Guid = host.Objects.AddPoint(New Point3d(1, 2, 3), attributes)

    Dim read As New ModelObject(host.Objects.FindId(id))
    Assert.Equal("Column", read.Name.ToString())
    Assert.Equal(ObjectColorSource.ColorFromObject, read.Display.Color.Value.Source)
    Assert.Equal(Color.FromArgb(10, 20, 30).ToArgb(), CType(read.Display.Color.Value, ModelColor).ToArgb())

    ' A copy with a new name and colour flows through a param with the values written.
    Dim edit As ModelObject.Attributes = read.ToAttributes()
    edit.Name = "Column 2"
    ' Assigning ColorFromLayer sets only the colour source, with no colour value.
    edit.Display = New ObjectDisplay.Attributes() With {.Color = ObjectColorSource.ColorFromLayer}
    Dim param As New Param_ModelObject()
    param.PersistentData.Append(CType(edit, ModelObject))
    Dim document As GH_Document = NewDocument()
    document.AddObject(param, False)
    document.NewSolution(False)

    Dim written = param.VolatileData.AllData(True).Cast(Of ModelObject)().Single()
    Assert.Equal("Column 2", written.Name.ToString())
    ' The written copy reports the layer as its colour source.
    Assert.Equal(ObjectColorSource.ColorFromLayer, written.Display.Color.Value.Source)
    ' The host object itself is untouched.
    Assert.Equal("Column", host.Objects.FindId(id).Attributes.Name)
  End Sub

  <Fact>
  Public Sub PushingAnEditedModelObjectWritesItBackIntoTheHostObject()
    Dim host As RhinoDoc = NewHostDocument()
    Dim id As Guid = host.Objects.AddPoint(New Point3d(1, 2, 3), New ObjectAttributes() With {.Name = "Column"})
    Dim objects As New Param_ModelObject()
    objects.PersistentData.Append(New ModelObject(id))
    Dim document As GH_Document = NewDocument()
    document.AddObject(objects, False)
    document.NewSolution(False)

    Dim edit As ModelObject.Attributes = objects.VolatileData.AllData(True).Cast(Of ModelObject)().Single().ToAttributes()
    edit.Name = "Column 2"
    Dim pushed As Guid
    ' Baking without attributes pushes: the host object is found by its id and modified.
    Assert.True(DirectCast(CType(edit, ModelObject), IGH_BakeAwareData).BakeGeometry(host, Nothing, pushed))

    ' The pushed id equals the original id, and the count of 1 shows that no new object was added.
    Assert.Equal(id, pushed)
    Assert.Equal(1, host.Objects.Count)
    Assert.Equal("Column 2", host.Objects.FindId(id).Attributes.Name)
  End Sub

  <Fact>
  Public Sub MatchTextFiltersByItsModeAndNegateAndKeepsThemInFiles()
    Dim param As New Param_MatchText()
    ' A new param matches wildcards.
    Assert.True(param.MatchText("Wall A", "wall*", True, Globalization.CultureInfo.InvariantCulture))
    Assert.False(param.MatchText("Roof", "wall*", True, Globalization.CultureInfo.InvariantCulture))

    param.MatchingMode = GH_PatternMatching.MatchingMode.Regex
    ' Both the Regex mode and Negate are written to the chunk.
    param.Negate = True
    Dim chunk As New GH_LooseChunk("MatchText")
    param.Write(chunk)
    Dim read As New Param_MatchText()
    read.Read(chunk)
    Assert.Equal(GH_PatternMatching.MatchingMode.Regex, read.MatchingMode)
    ' With Negate on, "Roof" matching ^R gives False, while "Wall" not matching gives True.
    Assert.False(read.MatchText("Roof", "^R", False, Globalization.CultureInfo.InvariantCulture))
    Assert.True(read.MatchText("Wall", "^R", False, Globalization.CultureInfo.InvariantCulture))
    ' The regex mode also appears as a state tag on the param.
    Assert.Contains(read.StateTags, Function(tag) tag.Name = "Regular Expression")

    ' Equals is left out of the file, and reads back as Equals, not the new param's wildcards.
    Dim equalsChunk As New GH_LooseChunk("MatchText")
    Call New Param_MatchText() With {.MatchingMode = GH_PatternMatching.MatchingMode.Equals}.Write(equalsChunk)
    Dim plain As New Param_MatchText()
    plain.Read(equalsChunk)
    Assert.Equal(GH_PatternMatching.MatchingMode.Equals, plain.MatchingMode)
    ' Equals compares the whole text, so "Wall*" is not taken as a wildcard for "Wall A".
    Assert.False(plain.MatchText("Wall A", "Wall*", False, Globalization.CultureInfo.InvariantCulture))
  End Sub

  <Fact>
  Public Sub BakingACentermarkThatMakesNoObjectReportsNoId()
    Dim host As RhinoDoc = NewHostDocument()
    Dim marks As New Param_Centermark()
    marks.PersistentData.Append(New GH_Centermark())
    Dim document As GH_Document = NewDocument()
    document.AddObject(marks, False)
    document.NewSolution(False)

    Dim ids As New List(Of Guid)
    ' Baking the empty centermark makes no host object, so nothing is appended to ids.
    marks.BakeGeometry(host, host.CreateDefaultAttributes(), ids)
    Assert.Empty(ids)
  End Sub

  <Fact>
  Public Sub ColourGradientReadsBackEachStopItWrote()
    Dim gradient As New Rhino.Display.ColorGradient()
    ' The gradient has red at position 0 and blue at position 1.
    gradient.SetColorStops({New Rhino.Display.ColorStop(Color.Red, 0.0), New Rhino.Display.ColorStop(Color.Blue, 1.0)})
    Dim chunk As New GH_LooseChunk("Gradient")
    Call New DisplayColorGradient(gradient).Write(chunk)
    Dim read As New DisplayColorGradient(New Rhino.Display.ColorGradient())
    ' Read must report success before the stops are compared.
    Assert.True(read.Read(chunk))
    Dim stops As Rhino.Display.ColorStop() = read.Value.GetColorStops()
    Assert.Equal({Color.Red.ToArgb(), Color.Blue.ToArgb()}, stops.Select(Function(s) s.Color.ToArgb()))
    ' Both the colour and the position of each stop survive, in their original order.
    Assert.Equal({0.0, 1.0}, stops.Select(Function(s) s.Position))
  End Sub

  <Fact>
  Public Sub AttributeKeyFromAnOlderFileKeepsItsUserTextExpression()
    ' Older files store only a source byte, where 1 stands for the objects' user text.
    Dim chunk As New GH_LooseChunk("Key")
    ' A current chunk is written first, and its AttributesSource is then overwritten the way an
    ' older file stores it.
    Call New Param_ModelAttributeKey().Write(chunk)
    chunk.SetByte("AttributesSource", 1)
    Dim read As New Param_ModelAttributeKey()
    read.Read(chunk)
    ' A source of 1 is read as the UserText base property.
    Assert.Equal("UserText", read.BaseProperty)
  End Sub

  <Fact>
  Public Sub PrintWidthParamTakesNumbersAsWidths()
    Dim document As GH_Document = NewDocument()
    Dim numbers As New Param_Number()
    numbers.PersistentData.Append(New GH_Number(0.35))
    ' The value 0.35 becomes a width, and the value -1 is expected to become NoPrint.
    numbers.PersistentData.Append(New GH_Number(-1))
    document.AddObject(numbers, False)
    Dim widths As New Grasshopper.Rhinoceros.Drafting.Params.Param_ModelLineWidth()
    document.AddObject(widths, False)
    ' Wiring the number param as source makes each number flow into the width param.
    widths.AddSource(numbers)
    document.NewSolution(False)

    Dim values = widths.VolatileData.AllData(True).Cast(Of Grasshopper.Rhinoceros.Drafting.ModelLineWidth)().ToList()
    Assert.Equal(0.35, values(0).Value)
    ' The second value is the NoPrint width rather than a width of -1.
    Assert.Equal(Grasshopper.Rhinoceros.Drafting.ModelLineWidth.NoPrint, values(1))
  End Sub

End Class
