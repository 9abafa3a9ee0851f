Imports System.IO
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

''' <summary>
''' The kernel jobs of part 005: documents built from params, components and wires and solved,
''' data trees, documents saved and opened as .gh files, undo, and the rules they rest on.
''' </summary>
Public Class KernelTests

  ''' <summary>A new document; documents solve only once enabled (the editor enables the one it shows).</summary>
  Private Shared Function NewDocument() As GH_Document
    Return New GH_Document() With {.Enabled = True}
  End Function

  ''' <summary>A number param holding the given values as persistent data, added to the document.</summary>
  Private Shared Function Numbers(ByVal document As GH_Document, ParamArray values As Double()) As Param_Number
    Dim param As New Param_Number()
    For Each value As Double In values
      ' Values go onto a single branch in order, so Numbers(document, 1, 2, 3) reads as {0}:1,2,3
      ' in the asserts below.
      param.PersistentData.Append(New GH_Number(value))
    Next
    document.AddObject(param, False)
    Return param
  End Function

  ''' <summary>The paths of a tree and the items in each branch, e.g. "{0:1}:2".</summary>
  Private Shared Function Branches(ByVal tree As IGH_Structure) As String()
    Dim result As New List(Of String)
    For i As Integer = 0 To tree.PathCount - 1
      Dim items As New List(Of String)
      For Each goo As IGH_Goo In tree.Branch(i)
        ' Null items are written as "null" so that empty slots stay visible. Branches follow the
        ' tree's path order, so a grafted 1,2,3 gives {0:0}:1, {0:1}:2 and {0:2}:3.
        items.Add(If(goo Is Nothing, "null", goo.ToString()))
      Next
      result.Add(tree.Paths(i).ToString() & ":" & String.Join(",", items))
    Next
    Return result.ToArray()
  End Function

  Friend Shared Function Messages(ByVal obj As IGH_ActiveObject, ByVal level As GH_RuntimeMessageLevel) As String
    ' All messages of one level are joined with "|" so Assert.Contains can search any of them in
    ' one string; the method is Friend so other test classes can use it too.
    Return String.Join("|", obj.RuntimeMessages(level))
  End Function

  <Fact>
  Public Sub DocumentOfTreeComponentsSolvesThroughWires()
    Dim document As GH_Document = NewDocument()
    Dim source As Param_Number = Numbers(document, 1, 2, 3)
    Dim graft As New GH_GraftTreeComponent()
    document.AddObject(graft, False)
    graft.Params.Input(0).AddSource(source)
    Dim flatten As New GH_FlattenTreeComponent()
    document.AddObject(flatten, False)
    flatten.Params.Input(0).AddSource(graft.Params.Output(0))
    Dim simplify As New GH_SimplifyTreeComponent()
    document.AddObject(simplify, False)
    ' The graft output feeds both flatten and simplify, so a single output drives two consumers in
    ' the same solution.
    simplify.Params.Input(0).AddSource(graft.Params.Output(0))

    document.NewSolution(False)

    Assert.Equal(New String() {"{0:0}:1", "{0:1}:2", "{0:2}:3"}, Branches(graft.Params.Output(0).VolatileData))
    Assert.Equal(New String() {"{0}:1,2,3"}, Branches(flatten.Params.Output(0).VolatileData))
    ' Simplify drops the leading 0 that {0:0}, {0:1} and {0:2} all share, leaving {0}, {1} and
    ' {2}.
    Assert.Equal(New String() {"{0}:1", "{1}:2", "{2}:3"}, Branches(simplify.Params.Output(0).VolatileData))

    ' A new value upstream reaches the outputs on the next solution.
    source.PersistentData.Append(New GH_Number(4))
    ' Expiring the source after the append is what makes the next NewSolution recompute it and the
    ' chain below it, so flatten picks up the new value 4.
    source.ExpireSolution(False)
    document.NewSolution(False)
    Assert.Equal(New String() {"{0}:1,2,3,4"}, Branches(flatten.Params.Output(0).VolatileData))
  End Sub

  <Fact>
  Public Sub TreesGraftFlattenAndSimplifyByPath()
    Dim tree As New GH_Structure(Of GH_Integer)()
    tree.Append(New GH_Integer(1), New GH_Path(0, 1, 0))
    tree.Append(New GH_Integer(2), New GH_Path(0, 1, 0))
    tree.Append(New GH_Integer(3), New GH_Path(0, 2, 1))
    Assert.Equal(2, tree.PathCount)
    ' Two distinct paths hold three items: {0;1;0} has two and {0;2;1} has one.
    Assert.Equal(3, tree.DataCount)

    Dim grafted As GH_Structure(Of GH_Integer) = tree.Duplicate()
    ' Graft adds each item's index to its path, so the second item on {0;1;0} moves to {0;1;0;1}.
    grafted.Graft(GH_GraftMode.None)
    Assert.Equal(New String() {"{0:1:0:0}:1", "{0:1:0:1}:2", "{0:2:1:0}:3"}, Branches(grafted))

    ' Only the shared leading 0 goes with leading overlaps; all overlaps take the trailing ones too.
    Dim leading As GH_Structure(Of GH_Integer) = tree.Duplicate()
    leading.Simplify(GH_SimplificationMode.CollapseLeadingOverlaps)
    ' {0;1;0} and {0;2;1} share only the leading 0; dropping it gives {1;0} and {2;1}, with the
    ' items staying in their branches.
    Assert.Equal(New String() {"{1:0}:1,2", "{2:1}:3"}, Branches(leading))

    Dim flat As GH_Structure(Of GH_Integer) = tree.Duplicate()
    ' Flatten puts every item, in path order, onto the one path given, here {5}.
    flat.Flatten(New GH_Path(5))
    Assert.Equal(New String() {"{5}:1,2,3"}, Branches(flat))
    ' The source tree is untouched by the work on its duplicates.
    Assert.Equal(2, tree.PathCount)
  End Sub

  <Fact>
  Public Sub DocumentSavedAsGhOpensWithObjectsWiresAndValues()
    Dim document As GH_Document = NewDocument()
    Dim source As Param_Number = Numbers(document, 1.5, 2.5)
    Dim flatten As New GH_FlattenTreeComponent()
    document.AddObject(flatten, False)
    flatten.Params.Input(0).AddSource(source)
    ' A unique temp name keeps separate runs apart, and the Finally deletes the file even when an
    ' assert fails.
    Dim file As String = Path.Combine(Path.GetTempPath(), "kernel_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))

      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      Dim opened As GH_Document = io.Document
      ' Open loads the file into a new GH_DocumentIO, whose Document records the path it came
      ' from.
      Assert.Equal(file, opened.FilePath)
      Assert.Equal(2, opened.ObjectCount)
      Dim number As Param_Number = DirectCast(opened.FindObject(source.InstanceGuid, True), Param_Number)
      Dim component As GH_FlattenTreeComponent = DirectCast(opened.FindObject(flatten.InstanceGuid, True), GH_FlattenTreeComponent)
      Assert.Equal(New String() {"{0}:1.5,2.5"}, Branches(number.PersistentData))
      ' Both objects keep their InstanceGuid through save and open, so FindObject matches them.
      ' The restored wire points at the reopened param, not at the original one.
      Assert.Same(number, component.Params.Input(0).Sources.Single())

      ' The opened document is only solved after Enabled is set here.
      opened.Enabled = True
      opened.NewSolution(False)
      Assert.Equal(New String() {"{0}:1.5,2.5"}, Branches(component.Params.Output(0).VolatileData))
    Finally
      ' IO.File is written out in full because the local variable named file hides the File class
      ' in this case-insensitive language.
      If IO.File.Exists(file) Then IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub UndoRemovesAnAddedObject()
    Dim document As GH_Document = NewDocument()
    Dim param As Param_Number = Numbers(document, 7)
    ' Numbers has already added the param; this call only records the add, and that record gives
    ' the one undo step.
    document.UndoUtil.RecordAddObjectEvent("Add", param)
    Assert.Equal(1, document.UndoServer.UndoCount)

    document.UndoServer.PerformUndo()
    Assert.Equal(0, document.ObjectCount)
    Assert.Null(document.FindObject(param.InstanceGuid, True))
    Assert.Equal(0, document.UndoServer.UndoCount)
    ' PerformUndo removes the param from the document and moves the record from the undo list to
    ' the redo list.
    Assert.Equal(1, document.UndoServer.RedoCount)
  End Sub

  <Fact>
  Public Sub WiresConvertTextAndReportWhatFails()
    Dim document As GH_Document = NewDocument()
    Dim text As New Param_String()
    text.PersistentData.Append(New GH_String("2.5"))
    text.PersistentData.Append(New GH_String("abc"))
    document.AddObject(text, False)
    Dim number As New Param_Number()
    document.AddObject(number, False)
    ' A text param feeds a number param, so each item is converted as it crosses the wire.
    number.AddSource(text)

    document.NewSolution(False)

    ' "2.5" converts through the wire; "abc" is dropped with an error on the receiving param.
    Assert.Equal(New String() {"{0}:2.5"}, Branches(number.VolatileData))
    Assert.Contains("Data conversion failed from Text to Number", Messages(number, GH_RuntimeMessageLevel.Error))
    Dim value As Double
    Assert.True(GH_Convert.ToDouble(New GH_String("2.5"), value, GH_Conversion.Both))
    Assert.Equal(2.5, value)
    Assert.False(GH_Convert.ToDouble(New GH_String("abc"), value, GH_Conversion.Both))
  End Sub

  <Fact>
  Public Sub ComponentWithoutInputsWarnsAndGivesNothing()
    Dim document As GH_Document = NewDocument()
    Dim graft As New GH_GraftTreeComponent()
    document.AddObject(graft, False)

    document.NewSolution(False)

    ' The graft's input has neither a source nor persistent data. The warning is placed on that
    ' input param, the component's level reads as Warning, and the output stays empty.
    Assert.Equal(GH_RuntimeMessageLevel.Warning, graft.RuntimeMessageLevel)
    Assert.Contains("Input parameter T failed to collect data", Messages(graft.Params.Input(0), GH_RuntimeMessageLevel.Warning))
    Assert.True(graft.Params.Output(0).VolatileData.IsEmpty)
  End Sub

  <Fact>
  Public Sub UnknownColourNameDoesNotConvert()
    Dim colour As System.Drawing.Color
    Assert.True(GH_Convert.ToColor(New GH_String("Red"), colour, GH_Conversion.Both))
    Assert.Equal(System.Drawing.Color.Red.ToArgb(), colour.ToArgb())
    ' A known colour name converts to the same ARGB as Color.Red, while an unknown name returns
    ' False.
    Assert.False(GH_Convert.ToColor(New GH_String("banana"), colour, GH_Conversion.Both))
  End Sub

  <Fact>
  Public Sub PolylineDomainSpansItsSegments()
    Dim polyline As New Rhino.Geometry.Polyline({New Rhino.Geometry.Point3d(0, 0, 0), New Rhino.Geometry.Point3d(1, 0, 0), New Rhino.Geometry.Point3d(1, 1, 0)})
    Dim domain As Rhino.Geometry.Interval
    Assert.True(GH_Convert.ToInterval(polyline, domain, GH_Conversion.Both))
    ' The interval has to match the domain of a PolylineCurve made from the same three points.
    Assert.Equal(New Rhino.Geometry.PolylineCurve(polyline).Domain, domain)
  End Sub

  <Fact>
  Public Sub ConeConvertsToACappedBrep()
    Dim cone As New Rhino.Geometry.Cone(Rhino.Geometry.Plane.WorldXY, 2.0, 1.0)
    Dim brep As Rhino.Geometry.Brep = Nothing
    ' The cone has height 2 and radius 1 on WorldXY; the resulting brep must be a closed solid.
    Assert.True(GH_Convert.ToBrep(cone, brep, GH_Conversion.Both))
    Assert.True(brep.IsSolid)
  End Sub

  <Fact>
  Public Sub MovedTextReportsItsNewBox()
    Dim text As New GH_TextEntity(Rhino.Geometry.TextEntity.Create("Tag", Rhino.Geometry.Plane.WorldXY, New Rhino.DocObjects.DimensionStyle(), False, 0, 0))
    Dim before As Rhino.Geometry.BoundingBox = text.Boundingbox
    text.Transform(Rhino.Geometry.Transform.Translation(10, 0, 0))
    ' Comparing the box centre before and after a 10-unit move along X shows that Boundingbox
    ' reflects the transform.
    Assert.Equal(before.Center.X + 10, text.Boundingbox.Center.X, 6)
  End Sub

  <Fact>
  Public Sub IdOfNoObjectConvertsToNoExtrusion()
    Dim extrusion As Rhino.Geometry.Extrusion = Nothing
    ' A new Guid names no host object, so there is nothing to convert.
    Assert.False(GH_Convert.ToExtrusion(Guid.NewGuid(), extrusion, GH_Conversion.Both))
  End Sub

  <Fact>
  Public Sub MeshWithoutFacesConvertsToNoSubD()
    Dim subd As Rhino.Geometry.SubD = Nothing
    ' A mesh with no faces converts to no SubD.
    Assert.False(GH_Convert.ToSubD(New Rhino.Geometry.Mesh(), subd, GH_Conversion.Both))
  End Sub

  <Fact>
  Public Sub MeshWithoutFacesConvertsToNoNumber()
    Dim value As Double
    ' A mesh with no faces converts to no number either.
    Assert.False(GH_Convert.ToDouble(New Rhino.Geometry.Mesh(), value, GH_Conversion.Both))
  End Sub

  <Fact>
  Public Sub BlackColourCastsToFalse()
    Dim black As IGH_QuickCast = New GH_Colour(System.Drawing.Color.FromArgb(0, 0, 0))
    ' Quick-casting black, with all channels at 0, to a Boolean gives False.
    Assert.False(black.QC_Bool())
  End Sub

  <Fact>
  Public Sub CurveReferringToAPointLoadsNoCurve()
    Dim host As New Rhino.RhinoDoc()
    Dim curve As New GH_Curve(host.Objects.AddPoint(New Rhino.Geometry.Point3d(1, 2, 3)))
    ' The GH_Curve is built from the id of a point object in the host document, so LoadGeometry
    ' returns False.
    Assert.False(curve.LoadGeometry(host))
  End Sub

  <Fact>
  Public Sub EmptyBlockInstanceGivesNoPlane()
    Dim plane As Rhino.Geometry.Plane
    ' A default-constructed instance reference converts to no plane.
    Assert.False(GH_Convert.ToPlane(New GH_InstanceReference(), plane, GH_Conversion.Both))
  End Sub

  <Fact>
  Public Sub DownstreamSearchKeepsItsFilterPastTheFirstRecipient()
    Dim document As GH_Document = NewDocument()
    Dim source As Param_Number = Numbers(document, 1)
    Dim graft As New GH_GraftTreeComponent()
    document.AddObject(graft, False)
    graft.Params.Input(0).AddSource(source)
    Dim flatten As New GH_FlattenTreeComponent()
    document.AddObject(flatten, False)
    flatten.Params.Input(0).AddSource(graft.Params.Output(0))
    Dim result As New Param_Number()
    document.AddObject(result, False)
    result.AddSource(flatten.Params.Output(0))

    ' Components only: the param at the end of the chain is left out.
    Dim found = document.FindAllDownstreamObjects(source, Function(obj) TypeOf obj Is IGH_Component)
    ' The chain runs source, graft, flatten, result. The search still follows the wires past graft
    ' to reach flatten, and the filter alone leaves out the result param. Items come back in chain
    ' order.
    Assert.Equal(New IGH_ActiveObject() {graft, flatten}, found)
  End Sub

  ''' <summary>A number param that counts the times it is told it left a document.</summary>
  Private Class RemovalCountingParam
    Inherits Param_Number
    Public Removals As Integer
    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      ' Each call is counted, and then the base method runs so the param's usual removal handling
      ' still happens.
      Removals += 1
      MyBase.RemovedFromDocument(document)
    End Sub
  End Class

  <Fact>
  Public Sub RemovingObjectsTellsOnlyThoseTheDocumentHeld()
    Dim document As GH_Document = NewDocument()
    Dim held As New RemovalCountingParam()
    document.AddObject(held, False)
    Dim elsewhere As New RemovalCountingParam()
    NewDocument().AddObject(elsewhere, False)

    ' The return value of 1 counts only the param this document held; the param in another
    ' document is neither removed nor notified.
    Assert.Equal(1, document.RemoveObjects({held, elsewhere}, False))
    Assert.Equal(1, held.Removals)
    Assert.Equal(0, elsewhere.Removals)
  End Sub

  <Fact>
  Public Sub FileWatcherHoldsAChangeWhileInactiveAndDropsItWhenDisposed()
    Dim file As String = Path.Combine(Path.GetTempPath(), "kernel_" & Guid.NewGuid().ToString("N") & ".txt")
    IO.File.WriteAllText(file, "a")
    Dim calls As Integer = 0
    ' The callback increments the counter with Interlocked because it runs on the watcher's own
    ' thread rather than the test thread.
    Dim watcher As GH_FileWatcher = GH_FileWatcher.CreateFileWatcher(file, GH_FileWatcherEvents.Changed,
      Sub(sender As GH_FileWatcher, name As String, change As WatcherChangeTypes) Threading.Interlocked.Increment(calls))
    Try
      ' No editor here: the change is reported on the watcher's own thread, a second after it.
      watcher.InvokeOnDefaultThread = False
      ' Changes are reported one second after they happen, and the sleeps below are timed around
      ' that buffer.
      watcher.Buffer = TimeSpan.FromSeconds(1)

      ' A change still waiting when the watcher goes inactive is held, then reported once it is active again.
      IO.File.AppendAllText(file, "b")
      ' The change is 400 ms old when the watcher goes inactive, still inside the one-second
      ' buffer, so it is held and not reported during the 1.5 s wait.
      Threading.Thread.Sleep(400)
      watcher.Active = False
      Threading.Thread.Sleep(1500)
      Assert.Equal(0, calls)
      watcher.Active = True
      ' Within two seconds of being made active again, the held change is reported exactly once.
      Threading.Thread.Sleep(2000)
      Assert.Equal(1, calls)

      ' A change still waiting when the watcher is disposed is never reported.
      IO.File.AppendAllText(file, "c")
      Threading.Thread.Sleep(400)
      ' Disposing 400 ms after the append, while the change is still buffered, discards it; the
      ' count stays at 1 after the wait.
      watcher.Dispose()
      Threading.Thread.Sleep(1500)
      Assert.Equal(1, calls)
    Finally
      ' The Finally disposes again so the watcher is released even if an earlier assert fails.
      watcher.Dispose()
      IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub DatesTakeTheOrdinalOfTheirDay()
    ' The day number carries its ordinal suffix: 1 gives 1st and 22 gives 22nd.
    Assert.Contains(" 1st 2024", GH_Format.FormatDate(New Date(2024, 3, 1)))
    ' 11, 12 and 13 take "th" although they end in 1, 2 and 3.
    Assert.Contains(" 11th 2024", GH_Format.FormatDate(New Date(2024, 3, 11)))
    Assert.Contains(" 12th 2024", GH_Format.FormatDate(New Date(2024, 3, 12)))
    Assert.Contains(" 13th 2024", GH_Format.FormatDate(New Date(2024, 3, 13)))
    Assert.Contains(" 22nd 2024", GH_Format.FormatDate(New Date(2024, 3, 22)))
  End Sub

  <Fact>
  Public Sub ReflectedSignaturesShowEachParameterWithItsTypeAndPassing()
    Dim text As String = GH_ScriptComponentUtilities.ReflectType_VB(0, "TryParse")
    ' The text shows TryParse as VB source, with ByVal and ByRef spelled out, and the ByRef
    ' parameter's type keeps the trailing & of its reflected type name.
    Assert.Contains("  TryParse(ByVal s As String, ByRef result As Int32&) As Boolean", text)
  End Sub

  <Fact>
  Public Sub MaterialCastsToItsColourText()
    Dim material As New GH_Material(System.Drawing.Color.Red)
    Dim text As String = Nothing
    Assert.True(material.CastTo(text))
    ' Casting a material to String gives the same text as ToString of the colour the material was
    ' made with.
    Assert.Equal(System.Drawing.Color.Red.ToString(), text)
  End Sub

  <Fact>
  Public Sub PredicateOfIntegersCastsToAPredicate()
    ' Cast wraps a typed Predicate(Of Integer), and Invoke then applies x > 2: 3 passes and 1 does
    ' not.
    Dim predicate As GH_Predicate = GH_Predicate.Cast(New Predicate(Of Integer)(Function(x) x > 2))
    Assert.True(predicate.Invoke(3))
    Assert.False(predicate.Invoke(1))
  End Sub

  <Fact>
  Public Sub DuplicatedPathIsEditedApartFromItsSource()
    Dim source As New GH_StructurePath(New GH_Path(1))
    Dim copy As GH_StructurePath = source.DuplicatePath()
    Assert.True(copy.CastFrom("{2;3}"))
    ' CastFrom parses "{2;3}" into the duplicate while the source still prints {1}, so the path
    ' was copied rather than shared.
    Assert.Equal("{1}", source.Value.ToString())
  End Sub

  <Fact>
  Public Sub WrappedTreeIsHandedToScriptsAsADuplicate()
    Dim tree As New GH_Structure(Of GH_Number)()
    tree.Append(New GH_Number(1), New GH_Path(0))
    Dim handed As Object = New GH_ObjectWrapper(tree).ScriptVariable()
    Assert.IsType(Of GH_Structure(Of GH_Number))(handed)
    ' ScriptVariable hands scripts a tree of the same type but a different instance, so script
    ' edits cannot reach the wrapped tree.
    Assert.NotSame(tree, handed)
  End Sub

  <Fact>
  Public Sub TimeEditorKeepsTheDayWithinTheNewMonthAndYear()
    Dim time As New GH_Time(New Date(2024, 1, 31))
    Dim proxy As IGH_GooProxy = time.EmitProxy()
    ' The proxy's properties are set through reflection. Starting on the 31st, moving to a 29-day
    ' February clamps the day to 29; changing the year then to one with a 28-day February clamps
    ' it again to 28.
    proxy.GetType().GetProperty("Month").SetValue(proxy, 2)
    Assert.Equal(New Date(2024, 2, 29), time.Value)
    proxy.GetType().GetProperty("Year").SetValue(proxy, 2023)
    Assert.Equal(New Date(2023, 2, 28), time.Value)
  End Sub

  <Fact>
  Public Sub UndoKeepsNoMoreRecordsThanItsLimit()
    Dim document As GH_Document = NewDocument()
    document.UndoServer.MaxRecords = 2
    For i As Integer = 1 To 3
      document.UndoUtil.RecordAddObjectEvent("Add " & i, Numbers(document, i))
    Next
    ' With a limit of two records, the third record pushes out the oldest, and UndoNames lists the
    ' newest first.
    Assert.Equal(New String() {"Add 3", "Add 2"}, document.UndoServer.UndoNames.ToArray())
  End Sub

  <Fact>
  Public Sub FieldReadsBackTheLimitsOfItsElements()
    Dim limits As New Rhino.Geometry.Box(Rhino.Geometry.Plane.WorldXY, New Rhino.Geometry.Interval(0, 1), New Rhino.Geometry.Interval(0, 2), New Rhino.Geometry.Interval(0, 3))
    Dim field As New GH_Field()
    field.Elements.Add(New GH_PointCharge() With {.IsLimited = True, .Limits = limits})
    Dim tree As New GH_Structure(Of IGH_Goo)()
    tree.Append(field)
    Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Data")
    ' The limits box spans 1, 2 and 3 along X, Y and Z. The field and its limited element go
    ' through a loose chunk, and IsLimited and the Z interval must come back unchanged.
    Assert.True(tree.Write(chunk))

    Dim read As New GH_Structure(Of IGH_Goo)()
    Assert.True(read.Read(chunk))
    Dim element As IGH_FieldElement = DirectCast(read.AllData(False).Single(), GH_Field).Elements.Single()
    Assert.True(element.IsLimited)
    Assert.Equal(limits.Z, element.Limits.Z)
  End Sub

  <Fact>
  Public Sub WrappedRowMatrixConvertsToAPoint()
    Dim matrix As New Rhino.Geometry.Matrix(1, 3)
    matrix(0, 0) = 1 : matrix(0, 1) = 2 : matrix(0, 2) = 3
    Dim point As Rhino.Geometry.Point3d
    Assert.True(GH_Convert.ToPoint3d(New GH_Matrix(matrix), point, GH_Conversion.Both))
    ' The single row of the 1-by-3 matrix is read as X, Y and Z.
    Assert.Equal(New Rhino.Geometry.Point3d(1, 2, 3), point)
  End Sub

  <Fact>
  Public Sub InactiveObjectsListsTheGroupsOfADocument()
    Dim document As GH_Document = NewDocument()
    Numbers(document, 1)
    Dim group As New Grasshopper.Kernel.Special.GH_Group()
    document.AddObject(group, False)
    ' Only the group is listed; the number param added first is left out of InactiveObjects.
    Assert.Equal(New IGH_DocumentObject() {group}, document.InactiveObjects().ToArray())
  End Sub

  <Fact>
  Public Sub RenderCacheSortedByDepthPutsTheFarthestMeshFirst()
    Dim kernel As Reflection.Assembly = GetType(GH_Document).Assembly
    ' The render cache and render context types are looked up by name in the kernel assembly and
    ' built through reflection, and their members are reached the same way.
    Dim cache As Object = Activator.CreateInstance(kernel.GetType("Grasshopper.Kernel.GH_RenderCache"), 0)
    Dim primitives As IList = CType(cache.GetType().GetField("Primitives").GetValue(cache), IList)
    Dim material As Rhino.Render.RenderMaterial = Rhino.Render.RenderMaterial.CreateBasicMaterial(New Rhino.DocObjects.Material())
    For Each z As Double In {10.0, -10.0}
      Dim plane As New Rhino.Geometry.Plane(New Rhino.Geometry.Point3d(0, 0, z), Rhino.Geometry.Vector3d.ZAxis)
      Dim mesh As Rhino.Geometry.Mesh = Rhino.Geometry.Mesh.CreateFromPlane(plane, New Rhino.Geometry.Interval(0, 1), New Rhino.Geometry.Interval(0, 1), 1, 1)
      ' Two unit plane meshes are added at z=10 and z=-10, each paired with Double.NaN in a tuple.
      ' The mesh above goes in first, so any reordering must come from Compile.
      primitives.Add(ValueTuple.Create(New Rhino.Render.CustomRenderMeshes.Instance With {.Mesh = mesh, .Material = material}, Double.NaN))
    Next
    ' The camera looks down from above, so the mesh below is the farther one.
    Dim context As Object = Activator.CreateInstance(kernel.GetType("Grasshopper.Kernel.GH_RenderContext"), Nothing, New Rhino.DocObjects.ViewportInfo(), Nothing, Nothing, Nothing)
    ' The flag value is converted to the kernel's render-flags enum so that Invoke receives an
    ' argument of the right type.
    Dim sortByDepth As Object = [Enum].ToObject(kernel.GetType("Grasshopper.Kernel.GH_RenderFlags"), 256)
    cache.GetType().GetMethod("Compile").Invoke(cache, {context, sortByDepth})
    ' Primitives is read again after Compile, and the first entry must be the mesh whose lowest
    ' point is at z=-10.
    primitives = CType(cache.GetType().GetField("Primitives").GetValue(cache), IList)
    Dim first As Rhino.Render.CustomRenderMeshes.Instance = primitives(0).Item1
    Assert.Equal(-10.0, first.Mesh.GetBoundingBox(True).Min.Z)
  End Sub

  <Fact>
  Public Sub WrappedRectangleConvertsToItsCentre()
    Dim rectangle As New Rhino.Geometry.Rectangle3d(Rhino.Geometry.Plane.WorldXY, 2, 4)
    Dim point As Rhino.Geometry.Point3d
    Assert.True(GH_Convert.ToPoint3d(New GH_Rectangle(rectangle), point, GH_Conversion.Both))
    ' The rectangle runs 2 by 4 from the origin, so its centre is (1,2,0).
    Assert.Equal(New Rhino.Geometry.Point3d(1, 2, 0), point)
  End Sub

End Class
