Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

''' <summary>
''' The editor's menu jobs (part 005), each run by clicking its menu item in the editor that the
''' host command opens. Modal dialogs are answered from a timer, as a user would answer them.
''' </summary>
Public Class GrasshopperEditorMenuTests

  ''' <summary>
  ''' Every test starts here: the host command opens or shows the editor, and the assert fails the
  ''' test if the command reports failure. The editor returned is the shared instance, so all tests
  ''' act on the same window and menus.
  ''' </summary>
  Friend Shared Function Editor() As GH_DocumentEditor
    Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Window Show"))
    Return Grasshopper.Instances.DocumentEditor
  End Function

  ''' <summary>
  ''' Read afresh on each use rather than cached, so after File New or Open it gives the canvas
  ''' active at that moment, holding whichever document the editor shows now.
  ''' </summary>
  Friend Shared ReadOnly Property Canvas As GH_Canvas
    Get
      Return Grasshopper.Instances.ActiveCanvas
    End Get
  End Property

  ''' <summary>Clicks the menu item of that name, as the user does.</summary>
  Friend Shared Sub Click(ByVal editor As GH_DocumentEditor, ByVal name As String)
    ' Single throws unless the editor has exactly one direct MenuStrip, so a second or missing
    ' menu bar fails loudly instead of clicking the wrong item.
    Dim menu As MenuStrip = editor.Controls.OfType(Of MenuStrip)().Single()
    ' Searches the whole menu tree by Name, not by caption. Single throws when the name is absent
    ' or appears twice, so a renamed item surfaces as an exception here.
    Dim item As ToolStripItem = MenuItems(menu.Items).Single(Function(i) i.Name = name)
    item.PerformClick()
    ' Lets queued window messages, such as repaints and posted work, run before the caller asserts
    ' on the result.
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Flattens the menu depth first, each item before its drop-down children. For File{New, Open}
  ''' followed by Edit, the result is File, New, Open, Edit. Separators are included, since they are
  ''' ToolStripItems too.
  ''' </summary>
  Friend Shared Function MenuItems(ByVal items As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
    Dim all As New List(Of ToolStripItem)
    For Each item As ToolStripItem In items
      all.Add(item)
      If TypeOf item Is ToolStripDropDownItem Then all.AddRange(MenuItems(DirectCast(item, ToolStripDropDownItem).DropDownItems))
    Next
    Return all
  End Function

  ''' <summary>When a window with that title shows, answer it (fill it in and close it).</summary>
  Friend Shared Sub WhenShown(ByVal title As String, ByVal answer As Action(Of Form))
    ' A Windows Forms timer ticks on the UI thread. A modal dialog pumps its own message loop, so
    ' ticks still arrive while the click that opened it is blocked in ShowDialog. That is why
    ' callers arm this before the click, never after it.
    Dim timer As New Timer With {.Interval = 50}
    AddHandler timer.Tick,
      Sub()
        ' Matches the first visible form whose title is exactly equal. Hidden forms and partial
        ' titles are skipped.
        Dim form As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = title)
        ' While no such form is open, the timer keeps polling every 50 ms with no time limit.
        If form Is Nothing Then Return
        ' The timer is stopped before answering so the answer runs once, even if the answer itself
        ' pumps messages while the dialog closes.
        timer.Stop()
        timer.Dispose()
        answer(form)
      End Sub
    timer.Start()
  End Sub
  ''' <summary>
  ''' Depth-first search in Controls order that tests a child before descending into it, so an outer
  ''' match wins over a nested one. It returns Nothing when nothing matches, and a caller that then
  ''' clicks the result gets a NullReferenceException.
  ''' </summary>
  Friend Shared Function ControlOf(Of T As Control)(ByVal parent As Control, ByVal predicate As Func(Of T, Boolean)) As T
    For Each child As Control In parent.Controls
      If TypeOf child Is T AndAlso predicate(DirectCast(child, T)) Then Return DirectCast(child, T)
      Dim inner As T = ControlOf(Of T)(child, predicate)
      If inner IsNot Nothing Then Return inner
    Next
    Return Nothing
  End Function

  ''' <summary>A new document in the editor (File, New) holding numbers a -> b -> c.</summary>
  Friend Shared Function NewChain(ByVal editor As GH_DocumentEditor) As IGH_Param()
    ' File, New must leave the canvas on a fresh, empty document. Everything below is added to
    ' that document.
    Click(editor, "mnuNewDocument")
    Dim doc As GH_Document = Canvas.Document
    Assert.NotNull(doc)
    Assert.Empty(doc.Objects)
    Dim params As New List(Of IGH_Param)
    For i As Integer = 0 To 2
      ' "abc"(i) takes the i-th character, giving the nicknames numa, numb and numc that the tests
      ' assert on.
      Dim p As New Param_Number() With {.NickName = "num" & "abc"(i)}
      ' Creates the attributes whose pivot is set on the next line.
      p.CreateAttributes()
      ' The params sit in a row at x = 100, 220, 340 and y = 100.
      p.Attributes.Pivot = New PointF(100 + 120 * i, 100)
      ' Only the first param holds a stored value, 4.25; the other two get it through the wires.
      If i = 0 Then p.PersistentData.Append(New GH_Number(4.25))
      ' Wires each param to the one before it. Params(i - 1) exists because the list is filled in
      ' the same loop.
      If i > 0 Then p.AddSource(params(i - 1))
      doc.AddObject(p, False)
      params.Add(p)
    Next
    ' Runs a solution so 4.25 flows from numa through numb to numc before the tests inspect the
    ' data.
    doc.NewSolution(True)
    Return params.ToArray()
  End Function
  ''' <summary>
  ''' Sets every object's flag, selected only when it is listed. Called with no objects, it
  ''' deselects everything.
  ''' </summary>
  Friend Shared Sub SelectOnly(ByVal doc As GH_Document, ByVal ParamArray objects As IGH_DocumentObject())
    For Each obj As IGH_DocumentObject In doc.Objects
      obj.Attributes.Selected = objects.Contains(obj)
    Next
  End Sub
  ''' <summary>
  ''' Nicknames in the order SelectedObjects yields them, joined by commas. With nothing selected
  ''' the result is "".
  ''' </summary>
  Friend Shared Function Selected(ByVal doc As GH_Document) As String
    Return String.Join(",", doc.SelectedObjects().Select(Function(o) o.NickName))
  End Function

  <Fact>
  Public Sub NewAndCloseAskToSaveChangesFirst()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    Assert.Contains(doc, Grasshopper.Instances.DocumentServer)
    ' Marks the document changed so that Close asks whether to save instead of closing silently.
    doc.Modified()
    ' The close question is answered "No": the document closes unsaved.
    WhenShown("Close document", Sub(box) ControlOf(Of Button)(box, Function(b) b.Text.Replace("&", "") = "No").PerformClick())
    Click(ed, "mnuClose")
    ' After the close, the canvas shows a different document and the server no longer lists the
    ' closed one.
    Assert.NotSame(doc, Canvas.Document)
    Assert.DoesNotContain(doc, Grasshopper.Instances.DocumentServer)
  End Sub

  <Fact>
  Public Sub SelectInvertDeleteUndoAndRedo()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    Click(ed, "mnuSelectAll")
    Assert.Equal("numa,numb,numc", Selected(doc))
    Click(ed, "mnuDeselectAll")
    Assert.Equal("", Selected(doc))
    ' With only numb selected, inverting gives the other two, numa and numc.
    SelectOnly(doc, p(1))
    Click(ed, "mnuInvertSelection")
    Assert.Equal("numa,numc", Selected(doc))
    ' Deleting numa and numc leaves numb alone. Undo brings back all three, and redo removes the
    ' two again.
    Click(ed, "mnuDelete")
    Assert.Equal({"numb"}, doc.Objects.Select(Function(o) o.NickName).ToArray())
    Click(ed, "mnuUndo")
    Assert.Equal(3, doc.ObjectCount)
    Click(ed, "mnuRedo")
    Assert.Equal(1, doc.ObjectCount)
  End Sub

  <Fact>
  Public Sub GrowAndShiftTheSelectionAlongTheWires()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    ' The chain is numa → numb → numc. Growing upstream from numb adds numa, while growing both
    ' ways adds numa and numc.
    SelectOnly(doc, p(1))
    Click(ed, "mnuGrowUpstream")
    Assert.Equal("numa,numb", Selected(doc))
    SelectOnly(doc, p(1))
    Click(ed, "mnuGrowSelection")
    Assert.Equal("numa,numb,numc", Selected(doc))
    SelectOnly(doc, p(1))
    ' Shifting moves the selection along a wire rather than adding to it: numb becomes numc, then
    ' numc becomes numb again. Growing downstream from numb adds numc.
    Click(ed, "mnuShiftDownstream")
    Assert.Equal("numc", Selected(doc))
    Click(ed, "mnuShiftUpstream")
    Assert.Equal("numb", Selected(doc))
    Click(ed, "mnuGrowDownstream")
    Assert.Equal("numb,numc", Selected(doc))
  End Sub

  <Fact>
  Public Sub CopyAndPasteInPlaceAndWithAnOffset()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    SelectOnly(doc, p(0))
    Click(ed, "mnuCopy")
    ' Pasting in place keeps the pivot but gives a new InstanceGuid. The stored 4.25 is copied
    ' with it, and the paste leaves the copy as the only selection.
    Click(ed, "mnuPasteInPlace")
    Dim copy As Param_Number = DirectCast(doc.SelectedObjects().Single(), Param_Number)
    Assert.NotEqual(p(0).InstanceGuid, copy.InstanceGuid)
    Assert.Equal(p(0).Attributes.Pivot, copy.Attributes.Pivot)
    Assert.Equal(4.25, copy.PersistentData.FirstItem.Value)
    ' A plain paste lands offset by (10, 10) from the copied pivot. Three params plus two pastes
    ' make five objects.
    Click(ed, "mnuPaste")
    Dim second As IGH_DocumentObject = doc.SelectedObjects().Single()
    Assert.Equal(p(0).Attributes.Pivot + New SizeF(10, 10), second.Attributes.Pivot)
    Assert.Equal(5, doc.ObjectCount)
  End Sub

  <Fact>
  Public Sub UndoRemovesWhatPasteAndGroupAdded()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    SelectOnly(doc, p(0))
    Click(ed, "mnuCopy")
    ' Three params plus one pasted param plus one group make five objects. Each undo removes one
    ' step, latest first: the group, then the paste.
    Click(ed, "mnuPaste")
    Click(ed, "mnuGroupSelection")
    Assert.Equal(5, doc.ObjectCount)
    Click(ed, "mnuUndo")
    Assert.Empty(doc.Objects.OfType(Of GH_Group)())
    Click(ed, "mnuUndo")
    ' Equality is checked element by element in order, so the three originals must be back in
    ' their first order.
    Assert.Equal(p, doc.Objects.Cast(Of IGH_Param)())
  End Sub

  <Fact>
  Public Sub GroupClusterAndArrangeTheSelection()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    SelectOnly(doc, p(0))
    ' Draw order is the order of Objects. Bring to front moves the param to the end and put to
    ' back moves it to the start. Move forwards or backwards shifts it one place, here to index 1
    ' and back to index 0.
    Click(ed, "mnuBringToFront")
    Assert.Same(p(0), doc.Objects.Last())
    Click(ed, "mnuPutToBack")
    Assert.Same(p(0), doc.Objects.First())
    Click(ed, "mnuMoveForwards")
    Assert.Same(p(0), doc.Objects(1))
    Click(ed, "mnuMoveBackwards")
    Assert.Same(p(0), doc.Objects(0))

    SelectOnly(doc, p(0), p(1))
    Click(ed, "mnuGroupSelection")
    Dim group As GH_Group = doc.Objects.OfType(Of GH_Group)().Single()
    ' The member IDs are compared as sets, so the order in which the group stores them does not
    ' matter.
    Assert.Equal(New HashSet(Of Guid)({p(0).InstanceGuid, p(1).InstanceGuid}), New HashSet(Of Guid)(group.ObjectIDs))

    SelectOnly(doc, p(1), p(2))
    ' Clustering numb and numc replaces them with one cluster. numc can then no longer be found at
    ' the top level, and both number params live in the cluster's own document.
    Click(ed, "mnuClusterSelection")
    Dim cluster As GH_Cluster = doc.Objects.OfType(Of GH_Cluster)().Single()
    Assert.Null(doc.FindObject(p(2).InstanceGuid, True))
    Assert.Equal(2, cluster.InternalDocument.Objects.OfType(Of Param_Number)().Count())
  End Sub

  <Fact>
  Public Sub FindSelectsTheObjectsWhoseNameMatches()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    WhenShown("Find",
      Sub(box)
        ' Takes the first TextBox in the Find dialog. The search term is upper case and the
        ' expected match is lower case, so the test relies on matching that ignores case.
        ControlOf(Of TextBox)(box, Function(t) True).Text = "NUMC"
        ControlOf(Of Button)(box, Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
      End Sub)
    Click(ed, "mnuFind")
    Assert.Equal("numc", Selected(Canvas.Document))
  End Sub

  <Fact>
  Public Sub HiResExportWritesTheDocumentAsAnImage()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    ' The "N" format gives 32 hex digits without dashes, so parallel or repeated runs never share
    ' a file.
    Dim file As String = Path.Combine(Path.GetTempPath(), "hires_" & Guid.NewGuid().ToString("N") & ".png")
    ' The export options dialog is preloaded from these settings, so clicking its OK writes to
    ' this path at zoom 2.
    Grasshopper.Instances.Settings.SetValue("Canvas:HiResPath", file)
    Grasshopper.Instances.Settings.SetValue("Canvas:HiResZoom", 2.0)
    Try
      WhenShown("Image Export Options", Sub(dlg) ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick())
      Click(ed, "mnuExportHiRes")
      Assert.True(System.IO.File.Exists(file))
      Dim box As RectangleF = Canvas.Document.BoundingBox(False)
      Using image As New Bitmap(file)
        ' At zoom 2 the image must be at least twice the document's width; a 300-unit-wide box,
        ' for example, needs at least 600 pixels. The message shows both numbers on failure.
        Assert.True(image.Width >= 2 * box.Width, image.Width & " < 2 x " & box.Width)
      End Using
    Finally
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub DocumentsMenuShowsTheCanvasInTheMiddleOfTheDocumentThumbnail()
    Dim ed As GH_DocumentEditor = Editor()
    Click(ed, "mnuNewDocument")
    Dim documents As ToolStripMenuItem = MenuItems(ed.Controls.OfType(Of MenuStrip)().Single().Items).OfType(Of ToolStripMenuItem)().Single(Function(i) i.Name = "mnuDocuments")
    ' Opening the Documents drop-down and letting messages run is the step that has the editor
    ' draw the document thumbnail read below.
    documents.ShowDropDown()
    Application.DoEvents()
    documents.HideDropDown()
    Dim thumb As Bitmap = Canvas.Document.Thumbnail
    Assert.True(Canvas.ClientSize.Width > thumb.Width AndAlso Canvas.ClientSize.Height > thumb.Height)
    ' The canvas, scaled down, lies under the middle of the thumbnail, not the white behind it.
    Assert.NotEqual(Color.White.ToArgb(), thumb.GetPixel(thumb.Width \ 2, thumb.Height \ 2).ToArgb())
  End Sub

  <Fact>
  Public Sub DataViewerShowsTheDataOfThePickedParameter()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Click(ed, "mnuDataViewer")
    ' Last picks the most recently opened viewer in case an earlier one is still open. The Finally
    ' closes it so the next test starts without it.
    Dim viewer As GH_ParamViewerForm = Application.OpenForms.OfType(Of GH_ParamViewerForm)().Last()
    Try
      ' A click on the second number picks it.
      Dim at As PointF = Canvas.Viewport.ProjectPoint(p(1).Attributes.Bounds.Location + New SizeF(5, 5))
      ClickCanvas(Canvas, at)
      ' Mono's WebBrowser has no engine to show the page, so the page the viewer builds is read.
      Dim page As String = CStr(GetType(GH_ParamViewerForm).GetMethod("DataHtml", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(viewer, Nothing))
      Assert.Contains("4.25", page)
      ' The page must show the value 4.25 under the branch path {0}.
      Assert.Contains("{0}", page)
    Finally
      viewer.Close()
    End Try
  End Sub

  <Fact>
  Public Sub ViewAndDisplayItemsSwitchTheirSettings()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim box As RectangleF = p(0).Attributes.Bounds
    ' Snapshots the five settings so that clicking each item once can be checked as a flip of each
    ' value.
    Dim before As Boolean() = {Grasshopper.CentralSettings.CanvasFullNames, Grasshopper.CentralSettings.CanvasObjectIcons, Grasshopper.CentralSettings.CanvasFancyWires, Grasshopper.CentralSettings.PreviewMeshEdges, Grasshopper.CentralSettings.CanvasToolbar}
    For Each name As String In {"mnuFullNames", "mnuDrawIcons", "mnuDrawFancyWires", "mnuDrawMeshEdges", "mnuShowCanvasToolbar"}
      Click(ed, name)
    Next
    Assert.Equal(before.Select(Function(b) Not b).ToArray(), {Grasshopper.CentralSettings.CanvasFullNames, Grasshopper.CentralSettings.CanvasObjectIcons, Grasshopper.CentralSettings.CanvasFancyWires, Grasshopper.CentralSettings.PreviewMeshEdges, Grasshopper.CentralSettings.CanvasToolbar})
    ' An object drawn as an icon has the icon's height, one drawn by name the name's.
    Assert.NotEqual(box.Height, p(0).Attributes.Bounds.Height)
    ' Clicking the same five items again flips the settings back, so later tests see the values
    ' they started with.
    For Each name As String In {"mnuFullNames", "mnuDrawIcons", "mnuDrawFancyWires", "mnuDrawMeshEdges", "mnuShowCanvasToolbar"}
      Click(ed, name)
    Next
    Click(ed, "mnuPointStyleX")
    Assert.Equal(Rhino.Display.PointStyle.X, Grasshopper.CentralSettings.PreviewPointStyle)
    Click(ed, "mnuPointStyleSimple")
    Assert.Equal(Rhino.Display.PointStyle.Simple, Grasshopper.CentralSettings.PreviewPointStyle)
  End Sub

  <Fact>
  Public Sub ZoomExtentsBringsTheWholeDocumentIntoView()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    ' Moves the view far from the three params so they are all out of sight before zooming.
    Canvas.Viewport.MidPoint = New PointF(5000, 5000)
    Click(ed, "mnuZoomExtents")
    ' The zoom may animate over several frames, so the view is polled for up to three seconds,
    ' with messages pumped between checks.
    Dim until As DateTime = DateTime.Now.AddSeconds(3)
    Dim box As RectangleF = Canvas.Document.BoundingBox(False)
    While DateTime.Now < until AndAlso Not Canvas.Viewport.VisibleRegion.Contains(box)
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    End While
    Assert.True(Canvas.Viewport.VisibleRegion.Contains(box))
  End Sub

  <Fact>
  Public Sub SolverSwitchAndRecompute()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Try
      ' The same item switches the solver off here and back on further below. EnableSolutions is
      ' shared, which is why the Finally always turns it back on.
      Click(ed, "mnuDisableSolver")
      Assert.False(GH_Document.EnableSolutions)
      DirectCast(p(0), Param_Number).PersistentData.Clear()
      DirectCast(p(0), Param_Number).PersistentData.Append(New GH_Number(7))
      ' Expiring without recomputing, with the solver off, leaves the downstream data cleared.
      ' Recompute does not refill it, so numc holds no items.
      p(0).ExpireSolution(False)
      Click(ed, "mnuRecompute")
      Assert.Equal(0, p(2).VolatileDataCount)
      Click(ed, "mnuDisableSolver")
      Assert.True(GH_Document.EnableSolutions)
      ' Turning the solver back on solves the chain, so the new value 7 reaches numc as its single
      ' item.
      Assert.Equal(7.0, DirectCast(p(2).VolatileData.AllData(True).Single(), GH_Number).Value)
    Finally
      GH_Document.EnableSolutions = True
    End Try
  End Sub
  <Fact>
  Public Sub RecomputeAfterAValueChangeRedrawsTheCanvas()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim drawn As Integer = 0
    ' The lambda captures drawn and counts paint passes. The handler is removed in the Finally so
    ' later tests do not keep counting.
    Dim count As GH_Canvas.CanvasPostPaintObjectsEventHandler = Sub(c) drawn += 1
    AddHandler Canvas.CanvasPostPaintObjects, count
    Try
      DirectCast(p(0), Param_Number).PersistentData.Clear()
      DirectCast(p(0), Param_Number).PersistentData.Append(New GH_Number(7))
      Click(ed, "mnuRecompute")
      Assert.NotEqual(0, drawn)
    Finally
      RemoveHandler Canvas.CanvasPostPaintObjects, count
    End Try
  End Sub
  ''' <summary>Presses and releases the left button on the canvas at a control point.</summary>
  Friend Shared Sub ClickCanvas(ByVal canvas As GH_Canvas, ByVal at As PointF)
    ' CInt rounds the coordinates to whole pixels. The same arguments serve press and release, so
    ' the click has no drag.
    Dim args As New MouseEventArgs(MouseButtons.Left, 1, CInt(at.X), CInt(at.Y), 0)
    Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    ' OnMouseDown and OnMouseUp are protected. They are looked up on Control and invoked on the
    ' canvas, which runs the canvas's own overrides as a real click would.
    GetType(Control).GetMethod("OnMouseDown", flags).Invoke(canvas, {args})
    GetType(Control).GetMethod("OnMouseUp", flags).Invoke(canvas, {args})
    Application.DoEvents()
  End Sub

  <Fact>
  Public Sub MarkovWidgetOffersWhatFollowedTheLastPlacedObject()
    Dim ed As GH_DocumentEditor = Editor()
    Click(ed, "mnuNewDocument")
    ' The chain is cleared first, so the only history is number, integer, number. After a number,
    ' the integer is what followed it, making it the first suggestion.
    Grasshopper.Instances.MarkovChain.Clear()
    Dim number As Guid = New Param_Number().ComponentGuid
    Dim whole As Guid = New Param_Integer().ComponentGuid
    For Each id As Guid In {number, whole, number}
      Assert.True(Canvas.InstantiateNewObject(id, New PointF(0, 0), False))
    Next
    Dim widget As Grasshopper.GUI.Widgets.GH_MarkovWidget = Canvas.Widgets.OfType(Of Grasshopper.GUI.Widgets.GH_MarkovWidget)().Single()
    Assert.Equal(whole, widget.Suggestions().First().Guid)
    ' Its icon sits in the lower left corner; a click there places that object.
    Canvas.Refresh()
    ClickCanvas(Canvas, New PointF(12, Canvas.Viewport.Height - 12))
    ' One integer was placed earlier and the click adds another, so there are two.
    Assert.Equal(2, Canvas.Document.Objects.OfType(Of Param_Integer)().Count())
  End Sub

  <Fact>
  Public Sub MessageWidgetListsObjectsWithErrorsAndSelectsTheClickedOne()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    ' An error on numb makes it the listed object. Deselecting all first means only the click can
    ' select it.
    DirectCast(p(1), GH_ActiveObject).AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "broken")
    SelectOnly(Canvas.Document)
    Canvas.Refresh()
    ' Clicks 10 pixels from the right edge and 8 from the top.
    ClickCanvas(Canvas, New PointF(Canvas.Viewport.Width - 10, 8))
    Assert.Equal("numb", Selected(Canvas.Document))
  End Sub
  <Fact>
  Public Sub StoreViewAndMeasureTheCanvasFrameRate()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    ' Counts the views first, so the check holds whatever the document already stored.
    Dim views As Integer = Canvas.Document.Properties.ViewList.Count
    WhenShown("Named View Editor", Sub(dlg) ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick())
    Click(ed, "mnuStoreCurrentView")
    Assert.Equal(views + 1, Canvas.Document.Properties.ViewList.Count)
    Click(ed, "mnuCanvasFps")
    ' Measuring the frame rate reports its result in the editor's status bar.
    Assert.Contains("frames/second", ed.StatusBarEvent.Message)
  End Sub

  <Fact>
  Public Sub PreferencesMenuShowsTheWidgetPages()
    Dim ed As GH_DocumentEditor = Editor()
    Click(ed, "mnuPreferences")
    Dim preferences As GH_SettingsGUI = Application.OpenForms.OfType(Of GH_SettingsGUI)().Single()
    Try
      For Each page As String In {"Align", "Compass", "Markov", "Messages"}
        ' ShowPage reports whether the page exists, and the page name is the failure message.
        Assert.True(preferences.ShowPage(page), page)
        Application.DoEvents()
      Next
    Finally
      preferences.Close()
    End Try
  End Sub
  <Fact>
  Public Sub RecentFilesMenuReopensASavedDocument()
    Dim ed As GH_DocumentEditor = Editor()
    Dim file As String = Path.Combine(Path.GetTempPath(), "recent_" & Guid.NewGuid().ToString("N") & ".gh")
    ' The document is saved directly, outside the editor, so only the recent-files list can bring
    ' it onto the canvas.
    Dim doc As New GH_Document()
    doc.AddObject(New Param_Number() With {.NickName = "saved"}, False)
    Assert.True(New GH_DocumentIO(doc).Save(file))
    Try
      Grasshopper.Instances.MruServer.AppendRecentFileRecord(DateTime.Now, file)
      Dim menu As MenuStrip = ed.Controls.OfType(Of MenuStrip)().Single()
      Dim recent As ToolStripMenuItem = DirectCast(MenuItems(menu.Items).Single(Function(i) i.Name = "mnuRecentFiles"), ToolStripMenuItem)
      ' The recent items are looked up while the drop-down is shown.
      recent.ShowDropDown()
      ' Items are matched by Tag, which holds the path. String.Equals(Object) returns False for a
      ' null or non-string Tag.
      Dim item As ToolStripItem = recent.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) file.Equals(i.Tag))
      recent.HideDropDown()
      item.PerformClick()
      Assert.Equal(file, Canvas.Document.FilePath)
      Assert.Equal("saved", Canvas.Document.Objects.Single().NickName)
      ' The title follows the document and its modified state.
      Dim name As String = "Grasshopper - " & Path.GetFileNameWithoutExtension(file)
      ' The editor title shows the file name without extension, with an asterisk once the document
      ' is modified.
      Assert.Equal(name, ed.Text)
      Canvas.Document.Modified()
      Assert.Equal(name & "*", ed.Text)
    Finally
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub
  <Fact>
  Public Sub SaveCopyWritesTheFileAndKeepsTheDocumentPath()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    Dim file As String = Path.Combine(Path.GetTempPath(), "copy_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      ' The dialog's title includes its ellipsis character and must match exactly.
      AnswerFileDialog("Save As Copy…", file)
      Click(ed, "mnuSaveCopy")
      Assert.True(System.IO.File.Exists(file))
      ' Saving a copy writes the file but leaves the document's own path empty.
      Assert.True(String.IsNullOrEmpty(doc.FilePath), doc.FilePath)
      ' Reopening through a fresh GH_DocumentIO checks the copy itself, with all three params.
      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      Assert.Equal(3, io.Document.ObjectCount)
    Finally
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub

  ''' <summary>Answers the file dialog of that title with the path and its OK (Save/Open) button.</summary>
  Friend Shared Sub AnswerFileDialog(ByVal title As String, ByVal file As String)
    WhenShown(title,
      Sub(dlg)
        ' The editable combo box is the file-name field. The accept button is clicked by role, so
        ' its caption (Save or Open) does not matter.
        ControlOf(Of ComboBox)(dlg, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        DirectCast(dlg.AcceptButton, Button).PerformClick()
      End Sub)
  End Sub

  <Fact>
  Public Sub SaveAsThenOpenThroughTheFileDialogs()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    doc.Modified()
    Dim file As String = Path.Combine(Path.GetTempPath(), "saveas_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      AnswerFileDialog("Save As…", file)
      Click(ed, "mnuSaveDocumentAs")
      ' Save As gives the document its new path and clears the modified flag set before.
      Assert.Equal(file, doc.FilePath)
      Assert.False(doc.IsModified)
      Click(ed, "mnuNewDocument")
      AnswerFileDialog("Open…", file)
      Click(ed, "mnuOpenDocument")
      Assert.Equal(file, Canvas.Document.FilePath)
      ' Reopening after File New must restore the three params by nickname, in their saved order.
      Assert.Equal({"numa", "numb", "numc"}, Canvas.Document.Objects.Select(Function(o) o.NickName).ToArray())
    Finally
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub DocumentPropertiesDialogWritesItsFieldsBack()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    Dim props As GH_DocumentProperties = Canvas.Document.Properties
    ' The dialog title is built from the project file name.
    WhenShown("Properties for " & props.ProjectFileName,
      Sub(dlg)
        ControlOf(Of TextBox)(dlg, Function(t) t.Name = "txtCopyright").Text = "(c) test"
        ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick()
      End Sub)
    Click(ed, "mnuDocumentProperties")
    ' The same properties object is read after the dialog closes, so the OK must have written the
    ' field back into it.
    Assert.Equal("(c) test", props.CopyRight)
  End Sub

  <Fact>
  Public Sub DefaultMaterialsPageFollowsTheDocumentPreviewColours()
    Dim ed As GH_DocumentEditor = Editor()
    NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    Click(ed, "mnuPreferences")
    Dim preferences As GH_SettingsGUI = Application.OpenForms.OfType(Of GH_SettingsGUI)().Single()
    Try
      Assert.True(preferences.ShowPage("Default Materials"))
      Application.DoEvents()
      ' Looked up by name among all nested controls of the page.
      Dim normal As GH_MaterialPreviewControl = ControlOf(Of GH_MaterialPreviewControl)(preferences, Function(c) c.Name = "NormalPreview")
      Assert.Equal(doc.PreviewColour.ToArgb(), normal.Colour.ToArgb())
      ' The control must follow a colour set after the page is shown, not only the colour it had
      ' when it opened.
      doc.PreviewColour = Color.FromArgb(255, 10, 200, 30)
      Assert.Equal(doc.PreviewColour.ToArgb(), normal.Colour.ToArgb())
    Finally
      preferences.Close()
    End Try
  End Sub
  <Fact>
  Public Sub UpgradeComponentsReplacesObsoleteObjectsByTheirNewerVersion()
    Dim ed As GH_DocumentEditor = Editor()
    Dim p As IGH_Param() = NewChain(ed)
    Dim doc As GH_Document = Canvas.Document
    Dim old As New Grasshopper.Kernel.Components.GH_FlattenTreeComponent_OBSOLETE()
    old.Attributes.Pivot = New PointF(200, 250)
    doc.AddObject(old, False)
    ' The obsolete component's first input is wired from numa, so the upgrade can be checked for
    ' keeping that wire.
    old.Params.Input(0).AddSource(p(0))
    Click(ed, "mnuUpgradeComponents")
    Assert.DoesNotContain(doc.Objects, Function(o) TypeOf o Is Grasshopper.Kernel.Components.GH_FlattenTreeComponent_OBSOLETE)
    Dim upgraded = doc.Objects.OfType(Of Grasshopper.Kernel.Components.GH_FlattenTreeComponent)().Single()
    ' The newer component has the inputs Data and Path. Its first input keeps the single source
    ' the old one had.
    Assert.Equal({"Data", "Path"}, upgraded.Params.Input.Select(Function(i) i.Name).ToArray())
    Assert.Equal(1, upgraded.Params.Input(0).SourceCount)
    Assert.Equal("1 components upgraded", ed.StatusBarEvent.Message)
  End Sub
  <Fact>
  Public Sub DocumentFolderItemOpensTheFolderOfASavedDocumentOnly()
    Dim ed As GH_DocumentEditor = Editor()
    Click(ed, "mnuNewDocument")
    Dim all As IEnumerable(Of ToolStripItem) = MenuItems(ed.Controls.OfType(Of MenuStrip)().Single().Items)
    Dim fileMenu As ToolStripMenuItem = DirectCast(all.Single(Function(i) i.Name = "mnuFile"), ToolStripMenuItem)
    Dim item As ToolStripItem = all.Single(Function(i) i.Name = "mnuDocumentFolder")
    ' The item's enabled state is read while the File menu is open. For a document never saved, it
    ' is disabled.
    fileMenu.ShowDropDown()
    Assert.False(item.Enabled)
    fileMenu.HideDropDown()
    Dim folder As String = Path.Combine(Path.GetTempPath(), "docfolder_" & Guid.NewGuid().ToString("N"))
    ' Only the path is set, to a folder that does not exist yet. The item must then be enabled,
    ' and clicking it leaves that folder in place.
    Canvas.Document.FilePath = Path.Combine(folder, "saved.gh")
    Try
      fileMenu.ShowDropDown()
      Assert.True(item.Enabled)
      item.PerformClick()
      fileMenu.HideDropDown()
      Assert.True(Directory.Exists(folder))
    Finally
      ' A plain Delete only removes an empty folder.
      If Directory.Exists(folder) Then Directory.Delete(folder)
    End Try
  End Sub

  <Fact>
  Public Sub ExportHelpRunsTheHostMacroThatExportsTheHelpIntoTheChosenFolder()
    Dim ed As GH_DocumentEditor = Editor()
    Dim folder As String = Path.Combine(Path.GetTempPath(), "gh_help_" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(folder)
    ' The current export folder is kept so the Finally can put it back.
    Dim saved As String = Grasshopper.Instances.Settings.GetValue("Help:ExportFolder", String.Empty)
    Grasshopper.Instances.Settings.SetValue("Help:ExportFolder", folder)
    Dim output As New StringWriter()
    Dim out As TextWriter = Console.Out
    Try
      ' The item runs the macro "! _GrasshopperExportHelp"; its folder dialog opens on the last export folder.
      WhenShown("Browse For Folder", Sub(f) ControlOf(Of Button)(f, Function(b) b.Text.Replace("&", "") = "OK").PerformClick())
      ' Console output is captured only around the click, then restored straight away so assertion
      ' output goes to the real console. The Finally restores it again in case the click throws.
      Console.SetOut(output)
      Click(ed, "mnuExportHelp")
      Console.SetOut(out)
      Assert.Contains("Command GrasshopperExportHelp: success", output.ToString())
      ' The help export must leave exactly one summary page in the chosen folder. The whole
      ' temporary folder is then deleted recursively.
      Assert.Single(Directory.GetFiles(folder, "* Help Summary.htm"))
    Finally
      Console.SetOut(out)
      Grasshopper.Instances.Settings.SetValue("Help:ExportFolder", saved)
      Directory.Delete(folder, True)
    End Try
  End Sub
End Class
