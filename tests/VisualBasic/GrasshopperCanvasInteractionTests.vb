Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Rhino.Geometry

''' <summary>
''' Canvas interactions of the editor (part 005) that go on over several mouse events: the sketch
''' the canvas toolbar's sketch button starts, the split that drags the objects on one side of
''' the mouse-down point, a wire dragged from a grip, and the search box a double click opens.
''' </summary>
Public Class GrasshopperCanvasInteractionTests

  ''' <summary>Sends a left-button mouse event to the canvas at a point in canvas units.</summary>
  Friend Shared Sub Mouse(ByVal canvas As GH_Canvas, ByVal handler As String, ByVal at As PointF)
    Dim p As PointF = canvas.Viewport.ProjectPoint(at)
    Dim clicks As Integer = If(handler = "OnMouseMove", 0, 1)
    GetType(Control).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(canvas, {New MouseEventArgs(MouseButtons.Left, clicks, CInt(p.X), CInt(p.Y), 0)})
  End Sub

  <Fact>
  Public Sub SketchButtonThenADragOnTheCanvasAddsOneSketchThatUndoRemoves()
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    GrasshopperEditorMenuTests.Click(ed, "mnuNewDocument")
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    Dim doc As GH_Document = canvas.Document
    Dim button As ToolStripItem = DirectCast(GetType(GH_DocumentEditor).GetProperty("SketchButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ed), ToolStripItem)
    button.PerformClick()
    Assert.False(button.Enabled)

    Dim stroke As PointF() = {New PointF(100, 100), New PointF(140, 120), New PointF(180, 110), New PointF(220, 150)}
    Mouse(canvas, "OnMouseDown", stroke(0))
    For i As Integer = 1 To stroke.Length - 1
      Mouse(canvas, "OnMouseMove", stroke(i))
    Next
    Mouse(canvas, "OnMouseUp", stroke(stroke.Length - 1))
    Application.DoEvents()

    ' One sketch holding the stroke (within the pixel rounding of the events), the sketch ended
    ' and its button enabled again.
    Dim mark As Polyline = doc.Objects.OfType(Of GH_Markup)().Single().Marks.Single()
    Assert.Equal(stroke.Length, mark.Count)
    For i As Integer = 0 To stroke.Length - 1
      Assert.InRange(mark(i).DistanceTo(New Point3d(stroke(i).X, stroke(i).Y, 0)), 0.0, 1.5)
    Next
    Assert.Null(canvas.ActiveInteraction)
    Assert.True(button.Enabled)

    GrasshopperEditorMenuTests.Click(ed, "mnuUndo")
    Assert.Empty(doc.Objects.OfType(Of GH_Markup)())
  End Sub

  <Fact>
  Public Sub SplitDragsTheObjectsPastTheMouseDownPointOverSeveralMovesAndUndoPutsThemBack()
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    Dim p As IGH_Param() = GrasshopperEditorMenuTests.NewChain(ed)
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    Dim before As PointF() = p.Select(Function(o) o.Attributes.Pivot).ToArray()

    ' Nothing in the editor starts a split: it is started at a mouse down between the first and
    ' the second object, as the canvas starts its interactions.
    Dim down As PointF = canvas.Viewport.ProjectPoint(New PointF(160, 300))
    canvas.ActiveInteraction = New GH_SplitInteraction(canvas, New GH_CanvasMouseEvent(canvas.Viewport, New MouseEventArgs(MouseButtons.Left, 1, CInt(down.X), CInt(down.Y), 0)))
    For Each x As Single In {170, 180, 190, 200}
      Mouse(canvas, "OnMouseMove", New PointF(x, 300))
    Next
    Assert.IsType(Of GH_SplitInteraction)(canvas.ActiveInteraction)
    Mouse(canvas, "OnMouseUp", New PointF(200, 300))
    Assert.Null(canvas.ActiveInteraction)

    ' The objects right of the mouse-down point moved by the whole drag; the one left of it stayed.
    Assert.Equal(before(0), p(0).Attributes.Pivot)
    For i As Integer = 1 To 2
      Assert.InRange(p(i).Attributes.Pivot.X - before(i).X, 38.0F, 42.0F)
      Assert.Equal(before(i).Y, p(i).Attributes.Pivot.Y)
    Next

    GrasshopperEditorMenuTests.Click(ed, "mnuUndo")
    Assert.Equal(before, p.Select(Function(o) o.Attributes.Pivot).ToArray())
  End Sub

  <Fact>
  Public Sub AWireDraggedFromAComponentOutputGripConnectsToAnInput()
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    Dim p As IGH_Param() = GrasshopperEditorMenuTests.NewChain(ed)
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    ' Addition, of the math components.
    Dim add As IGH_Component = DirectCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("D18DB32B-7099-4eea-85C4-8BA675EE8EC3")), IGH_Component)
    Assert.True(canvas.InstantiateNewObject(add, New PointF(160, 300), True))
    add.Attributes.PerformLayout()
    Mouse(canvas, "OnMouseDown", add.Params.Output(0).Attributes.OutputGrip)
    Mouse(canvas, "OnMouseMove", p(2).Attributes.InputGrip)
    Mouse(canvas, "OnMouseUp", p(2).Attributes.InputGrip)
    Assert.Same(add.Params.Output(0), p(2).Sources.Single())
  End Sub

  <Fact>
  Public Sub AWireFromAComponentOutputToItsOwnInputEndsInTheCyclicalMessage()
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    Dim p As IGH_Param() = GrasshopperEditorMenuTests.NewChain(ed)
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    Dim add As IGH_Component = DirectCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("D18DB32B-7099-4eea-85C4-8BA675EE8EC3")), IGH_Component)
    Assert.True(canvas.InstantiateNewObject(add, New PointF(160, 300), True))
    add.Attributes.PerformLayout()
    add.Params.Input(0).AddSource(p(0))
    Dim panel As New GH_Panel()
    panel.CreateAttributes()
    panel.Attributes.Pivot = New PointF(400, 300)
    panel.AddSource(add.Params.Output(0))
    canvas.Document.AddObject(panel, False)
    canvas.Document.NewSolution(False)
    ' The Addition's output dragged onto its own input B.
    Mouse(canvas, "OnMouseDown", add.Params.Output(0).Attributes.OutputGrip)
    Mouse(canvas, "OnMouseMove", add.Params.Input(1).Attributes.InputGrip)
    Mouse(canvas, "OnMouseUp", add.Params.Input(1).Attributes.InputGrip)
    Assert.Same(add.Params.Output(0), add.Params.Input(1).Sources.Single())
    ' The expiry ends and the solution after it finds the loop: the component shows the error.
    Assert.Contains(add.Params.Output(0).RuntimeMessages(GH_RuntimeMessageLevel.Error), Function(m) m.StartsWith("Cyclical data stream detected"))
    Assert.Equal(GH_RuntimeMessageLevel.Error, add.RuntimeMessageLevel)
  End Sub

  <Fact>
  Public Sub DoubleClickOnEmptyCanvasOpensTheSearchBoxWhoseEnterPlacesTheChosenComponentThere()
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    GrasshopperEditorMenuTests.NewChain(ed)
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    Dim at As New PointF(300, 250)
    Dim box As Func(Of GH_PopupSearchDialog) =
      Function()
        Mouse(canvas, "OnMouseDoubleClick", at)
        Return Application.OpenForms.OfType(Of GH_PopupSearchDialog)().Single()
      End Function
    Dim key As Action(Of TextBox, Keys) = Sub(t, k) GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(t, {New KeyEventArgs(k)})

    ' Escape closes the box; Enter places the first listed component at the double-click point.
    Dim search As GH_PopupSearchDialog = box()
    key(GrasshopperEditorMenuTests.ControlOf(Of TextBox)(search, Function(t) True), Keys.Escape)
    Assert.True(search.IsDisposed)
    search = box()
    Dim query As TextBox = GrasshopperEditorMenuTests.ControlOf(Of TextBox)(search, Function(t) True)
    query.Text = "Addition"
    Assert.Equal("Addition", GrasshopperEditorMenuTests.ControlOf(Of ListBox)(search, Function(l) True).SelectedItem)
    key(query, Keys.Enter)
    Assert.True(search.IsDisposed)
    ' The layout the canvas performs when it draws gives the bounds (the placement leaves it expired).
    Dim placed As IGH_Attributes = canvas.Document.Objects.Single(Function(o) o.Name = "Addition").Attributes
    placed.PerformLayout()
    Dim added As RectangleF = placed.Bounds
    Assert.InRange(added.X + 0.5F * added.Width - at.X, -1.5F, 1.5F)
    Assert.InRange(added.Y + 0.5F * added.Height - at.Y, -1.5F, 1.5F)
  End Sub

  <Fact>
  Public Sub AComponentPlacedFromTheSearchBoxWhileTheSolverIsLockedIsDrawn()
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    GrasshopperEditorMenuTests.NewChain(ed)
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    Dim drawn As Integer = 0
    Dim count As GH_Canvas.CanvasPostPaintObjectsEventHandler = Sub(c) drawn += 1
    GH_Document.EnableSolutions = False
    Try
      Mouse(canvas, "OnMouseDoubleClick", New PointF(300, 250))
      Dim query As TextBox = GrasshopperEditorMenuTests.ControlOf(Of TextBox)(Application.OpenForms.OfType(Of GH_PopupSearchDialog)().Single(), Function(t) True)
      query.Text = "Addition"
      AddHandler canvas.CanvasPostPaintObjects, count
      GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(query, {New KeyEventArgs(Keys.Enter)})
      Assert.Single(canvas.Document.Objects, Function(o) o.Name = "Addition")
      Assert.NotEqual(0, drawn)
    Finally
      RemoveHandler canvas.CanvasPostPaintObjects, count
      GH_Document.EnableSolutions = True
    End Try
  End Sub

  <Fact>
  Public Sub AColourPickerOpenedFromAFileIsDrawnAndAnswersAtItsPivotAndADragMovesIt()
    GrasshopperEditorMenuTests.Editor()
    Dim doc As New GH_Document()
    Dim saved As New GH_ColourPickerObject()
    saved.CreateAttributes()
    saved.Attributes.Pivot = New PointF(200, 10)
    Dim panel As New GH_Panel()
    panel.CreateAttributes()
    panel.Attributes.Pivot = New PointF(10, 200)
    panel.AddSource(saved)
    doc.AddObject(saved, False)
    doc.AddObject(panel, False)
    Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "picker_" & Guid.NewGuid().ToString("N") & ".gh")
    Assert.True(New GH_DocumentIO(doc).Save(file))
    Try
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Open " & file))
    Finally
      IO.File.Delete(file)
    End Try
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    ' The view another test left: the origin, the picker and the place it is dragged to in sight.
    canvas.Viewport.Zoom = 1
    canvas.Viewport.MidPoint = New PointF(300, 170)
    canvas.Viewport.ComputeProjection()
    Dim picker As IGH_Attributes = canvas.Document.FindObject(saved.InstanceGuid, True).Attributes
    Dim shown As IGH_Param = DirectCast(canvas.Document.FindObject(panel.InstanceGuid, True), IGH_Param)
    Dim colour As Func(Of String) = Function() shown.VolatileData.AllData(True).Single().ToString()
    Dim click As Action(Of PointF) =
      Sub(at)
        canvas.Refresh()
        Mouse(canvas, "OnMouseDown", at)
        Mouse(canvas, "OnMouseUp", at)
      End Sub
    ' Opened, its 180 x 310 box starts at its pivot (so it is saved so again); drawn there, a click
    ' in its colour square changes the panel's colour, and the same click at the origin does nothing.
    Assert.Equal(New RectangleF(200, 10, 180, 310), picker.Bounds)
    Dim before As String = colour()
    click(New PointF(77, 76))
    Assert.Equal(before, colour())
    click(New PointF(277, 86))
    Assert.NotEqual(before, colour())

    ' Dragged by its frame, the box goes with it and answers at its new place.
    Mouse(canvas, "OnMouseDown", New PointF(202, 160))
    For i As Integer = 1 To 4
      Mouse(canvas, "OnMouseMove", New PointF(202 + 50 * i, 160 + i))
    Next
    Mouse(canvas, "OnMouseUp", New PointF(402, 164))
    Assert.Equal(New RectangleF(400, 14, 180, 310), picker.Bounds)
    before = colour()
    click(New PointF(540, 144))
    Assert.NotEqual(before, colour())
  End Sub

  <Fact>
  Public Sub HoverOverAValueListAndACherryPickerJustPlacedWithTheSolverLockedShowsTheirTooltips()
    Dim ed As GH_DocumentEditor = GrasshopperEditorMenuTests.Editor()
    GrasshopperEditorMenuTests.Click(ed, "mnuNewDocument")
    Dim canvas As GH_Canvas = GrasshopperEditorMenuTests.Canvas
    canvas.Viewport.Zoom = 1
    canvas.Viewport.MidPoint = New PointF(canvas.Width / 2.0F, canvas.Height / 2.0F)
    Dim tooltip As GH_TooltipComponent = DirectCast(GetType(GH_Canvas).GetProperty("m_Tooltip", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(canvas), GH_TooltipComponent)
    Dim title As String = Nothing
    Dim shown As GH_TooltipComponent.PopulateTooltipEventHandler = Sub(s, e) title = e.Title
    ' An error window is closed and counted.
    Dim errors As Integer = 0
    Dim closer As New Timer With {.Interval = 50}
    AddHandler closer.Tick,
      Sub()
        For Each box As GH_ASSERT_DIALOG In Application.OpenForms.OfType(Of GH_ASSERT_DIALOG)().Where(Function(f) f.Visible).ToArray()
          errors += 1
          box.Close()
        Next
      End Sub
    GH_Document.EnableSolutions = False
    AddHandler tooltip.PopulateTooltip, shown
    closer.Start()
    Try
      For Each obj As IGH_DocumentObject In New IGH_DocumentObject() {New GH_ValueList(), New GH_ItemPicker()}
        ' Each at a point of its own: a tooltip waits for the cursor to move.
        Assert.True(canvas.InstantiateNewObject(obj, New PointF(300, If(TypeOf obj Is GH_ValueList, 250, 400)), True))
        obj.Attributes.PerformLayout()
        Dim b As RectangleF = obj.Attributes.Bounds
        Dim at As System.Drawing.Point = System.Drawing.Point.Round(canvas.Viewport.ProjectPoint(New PointF(b.X + b.Width / 2, b.Y + b.Height / 2)))
        ' The mouse rests over the object past the tooltip delay.
        title = Nothing
        Cursor.Position = canvas.PointToScreen(at)
        GetType(Control).GetMethod("OnMouseMove", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(canvas, {New MouseEventArgs(MouseButtons.None, 0, at.X, at.Y, 0)})
        Dim until As Date = Date.Now.AddSeconds(5)
        While title Is Nothing AndAlso Date.Now < until
          Application.DoEvents()
          Threading.Thread.Sleep(20)
        End While
        Assert.StartsWith(obj.NickName, title)
      Next
      Assert.Equal(0, errors)
    Finally
      closer.Dispose()
      RemoveHandler tooltip.PopulateTooltip, shown
      GH_Document.EnableSolutions = True
    End Try
  End Sub

End Class
