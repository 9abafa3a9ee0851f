Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports M = Tests.GrasshopperEditorMenuTests

''' <summary>
''' More of the editor's menu jobs (part 005), each run by clicking its menu item in the editor
''' that the host command opens, with the refusals they rest on.
''' </summary>
Public Class GrasshopperEditorJobsTests

  ''' <summary>Lets the window run until the condition holds (at most three seconds).</summary>
  Friend Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
    ' Polls for at most three seconds from the first call; the deadline is fixed once, so a slow
    ' condition cannot stretch the wait.
    Dim until As DateTime = DateTime.Now.AddSeconds(3)
    ' The deadline is tested before the condition, so the loop never calls the condition again
    ' once time is up; each pass pumps the window's messages and sleeps 20 ms, letting queued
    ' window work run while the test thread waits.
    While DateTime.Now < until AndAlso Not condition()
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    End While
    ' The condition is asked once more after the loop, so the result reflects the state at return
    ' even on a timeout; it must therefore be cheap and free of side effects, since it runs at
    ' least twice.
    Return condition()
  End Function
  ''' <summary>
  ''' Midpoint of a rectangle: for a box at (10, 20) that is 100 wide and 50 high, this gives (60,
  ''' 45).
  ''' </summary>
  Friend Shared Function Centre(ByVal box As RectangleF) As PointF
    Return New PointF(box.X + 0.5F * box.Width, box.Y + 0.5F * box.Height)
  End Function

  <Fact>
  Public Sub AnOpenedDocumentComputesAndANewOneTakesItsPlace()
    Dim ed As GH_DocumentEditor = M.Editor()
    ' Number a holds the persistent value 0.25 and b takes a as its source, so b only carries 0.25
    ' if the opened document was solved.
    Dim doc As New GH_Document()
    Dim a As New Param_Number()
    a.PersistentData.Append(New Grasshopper.Kernel.Types.GH_Number(0.25))
    Dim b As New Param_Number()
    b.AddSource(a)
    doc.AddObject(a, False)
    doc.AddObject(b, False)
    ' The "N" format gives 32 hex digits without dashes, so each run writes its own temp file and
    ' repeated or parallel runs cannot collide.
    Dim file As String = Path.Combine(Path.GetTempPath(), "computes_" & Guid.NewGuid().ToString("N") & ".gh")
    Assert.True(New GH_DocumentIO(doc).Save(file))
    Try
      ' Opened through the host's scripted command line rather than the editor menu.
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Open " & file))
      Dim opened As GH_Document = M.Canvas.Document
      ' The objects are looked up in the opened document by the instance ids of the saved ones, so
      ' the test relies on those ids surviving the save and the load.
      Assert.Equal(0.25, CDbl(DirectCast(opened.FindObject(b.InstanceGuid, True), IGH_Param).VolatileData.AllData(True).Single().ScriptVariable()))
      M.Click(ed, "mnuNewDocument")
      ' The new document takes the canvas; the opened one is left disabled while the new one is
      ' enabled.
      Assert.False(opened.Enabled)
      Assert.True(M.Canvas.Document.Enabled)
    Finally
      ' Runs even when an assertion fails, so no temp file is left behind.
      System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub SaveWritesTheDocumentToItsPath()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    Dim file As String = Path.Combine(Path.GetTempPath(), "save_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      ' Giving the document a path lets the save menu item write straight to it.
      doc.FilePath = file
      ' Marking the document modified means the IsModified check after saving shows that the save
      ' cleared the flag, rather than passing because the flag was never set.
      doc.Modified()
      M.Click(ed, "mnuSaveDocument")
      Assert.False(doc.IsModified)
      Assert.Equal("Save successfully completed...", ed.StatusBarEvent.Message)
      ' A fresh reader opens the written file, so the check reads what is on disk and not the
      ' document in memory.
      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      Assert.Equal({"numa", "numb", "numc"}, io.Document.Objects.Select(Function(o) o.NickName).ToArray())
    Finally
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub CutThenPasteInPlaceAndInTheCentreOfTheView()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim p As IGH_Param() = M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    ' Recorded before the cut, so the paste can be compared with where the object was.
    Dim pivot As PointF = p(0).Attributes.Pivot
    M.SelectOnly(doc, p(0))
    M.Click(ed, "mnuCut")
    ' The cut object is gone from the document, leaving two of the chain's three objects.
    Assert.Null(doc.FindObject(p(0).InstanceGuid, True))
    Assert.Equal(2, doc.ObjectCount)
    ' The paste after a cut lands where the cut objects were.
    M.Click(ed, "mnuPaste")
    ' The pasted copy is left selected, which is how it is found here.
    Assert.Equal(pivot, doc.SelectedObjects().Single().Attributes.Pivot)
    M.Click(ed, "mnuPasteInCenter")
    Dim pasted As IGH_DocumentObject = doc.SelectedObjects().Single()
    ' Layout is performed before the bounds are read, so they belong to the object at its new
    ' place.
    pasted.Attributes.PerformLayout()
    Dim view As PointF = Centre(M.Canvas.Viewport.VisibleRegion)
    Dim at As PointF = Centre(pasted.Attributes.Bounds)
    ' Centres are compared within 2 canvas units, allowing for the rounding of the layout.
    Assert.True(Math.Abs(view.X - at.X) < 2 AndAlso Math.Abs(view.Y - at.Y) < 2, at.ToString() & " is not the view centre " & view.ToString())
    ' Two objects left after the cut plus the two pasted copies.
    Assert.Equal(4, doc.ObjectCount)
  End Sub

  <Fact>
  Public Sub ZoomSelectedAndTheFourFocusCornersMoveTheView()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim p As IGH_Param() = M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    ' Moving p(2) far down makes the document's bounding box tall enough for the corners to lie
    ' apart from each other.
    p(2).Attributes.Pivot = New PointF(340, 700)
    ' The layout is expired and performed again so the bounds follow the new pivot before the
    ' document box is read.
    p(2).Attributes.ExpireLayout()
    p(2).Attributes.PerformLayout()
    Dim box As RectangleF = doc.BoundingBox(False)

    M.SelectOnly(doc, p(2))
    ' The view is moved far away first, so the zoom has to move it for the check below to pass.
    M.Canvas.Viewport.MidPoint = New PointF(5000, 5000)
    M.Click(ed, "mnuZoomSelected")
    ' Polled rather than checked at once, so the view has time to settle while messages are
    ' pumped.
    Assert.True(WaitFor(Function() M.Canvas.Viewport.VisibleRegion.Contains(p(2).Attributes.Bounds)))

    ' Zoomed in so far that only one corner of the document is in view.
    M.Canvas.Viewport.Zoom = 4
    ' The projection is recomputed so VisibleRegion reflects the new zoom before any corner is
    ' tested.
    M.Canvas.Viewport.ComputeProjection()
    ' Each point lies 1 unit inside a corner of the document box, so it is inside the document
    ' whichever way its edges round.
    Dim corners As New Dictionary(Of String, PointF) From {
      {"mnuFocusUpperLeft", New PointF(box.Left + 1, box.Top + 1)},
      {"mnuFocusUpperRight", New PointF(box.Right - 1, box.Top + 1)},
      {"mnuFocusLowerLeft", New PointF(box.Left + 1, box.Bottom - 1)},
      {"mnuFocusLowerRight", New PointF(box.Right - 1, box.Bottom - 1)}}
    For Each corner As KeyValuePair(Of String, PointF) In corners
      M.Click(ed, corner.Key)
      ' The failure text carries the region, the box and the zoom, so a miss can be read without
      ' rerunning.
      Assert.True(WaitFor(Function() M.Canvas.Viewport.VisibleRegion.Contains(corner.Value)), corner.Key & " " & M.Canvas.Viewport.VisibleRegion.ToString() & " " & box.ToString() & " " & M.Canvas.Viewport.Zoom)
      Dim others As KeyValuePair(Of String, PointF)() = corners.Where(Function(c) c.Key <> corner.Key).ToArray()
      ' None of the other three corners may be visible, which proves the view shows a single
      ' corner.
      Assert.DoesNotContain(others, Function(c) M.Canvas.Viewport.VisibleRegion.Contains(c.Value))
      ' Focusing moves the view without changing the zoom.
      Assert.Equal(4.0F, M.Canvas.Viewport.Zoom)
    Next
  End Sub

  <Fact>
  Public Sub RibbonAndPreviewItemsSwitchTheirSettings()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim ribbon As Grasshopper.GUI.Ribbon.GH_Ribbon = ed.Controls.OfType(Of Grasshopper.GUI.Ribbon.GH_Ribbon)().Single()
    ' Kept so the point style can be restored in the Finally block.
    Dim pointStyle As Rhino.Display.PointStyle = Grasshopper.CentralSettings.PreviewPointStyle
    ' A function rather than a snapshot, so each call reads the settings as they are now.
    Dim settings As Func(Of Boolean()) = Function() {Grasshopper.CentralSettings.RibbonVisible, Grasshopper.CentralSettings.RibbonSeparators, Grasshopper.CentralSettings.RibbonDrawTabIcons, Grasshopper.CentralSettings.RibbonShowObscure, Grasshopper.CentralSettings.TooltipVisible}
    ' Each item is paired by index with the setting at the same place in the array above; the
    ' assertions rely on that order.
    Dim items As String() = {"mnuCategoryPanels", "mnuDrawSeparators", "mnuRibbonTabIcons", "mnuDrawAllComponents", "mnuShowTooltip"}
    Dim before As Boolean() = settings()
    Try
      For Each name As String In items
        M.Click(ed, name)
      Next
      ' One click on each item inverts exactly its own setting.
      Assert.Equal(before.Select(Function(b) Not b).ToArray(), settings())
      ' The ribbon control's visibility follows the setting.
      Assert.Equal(Grasshopper.CentralSettings.RibbonVisible, ribbon.Visible)
      M.Click(ed, "mnuPointStyleCircle")
      Assert.Equal(Rhino.Display.PointStyle.ControlPoint, Grasshopper.CentralSettings.PreviewPointStyle)
      ' The menus show the settings as check marks when they open.
      Assert.Equal(Grasshopper.CentralSettings.RibbonSeparators, DirectCast(SubItem(ed, "mnuView", "mnuView", "Panel Separators"), ToolStripMenuItem).Checked)
      ' After the circle item, the "Point" entry of the preview point sub menu shows as checked.
      Assert.True(DirectCast(SubItem(ed, "mnuDisplay", "mnuPreviewPointFlavour", "Point"), ToolStripMenuItem).Checked)
    Finally
      ' Each item is clicked a second time, which inverts its setting back.
      For Each name As String In items
        M.Click(ed, name)
      Next
      ' The point style is restored directly from the saved value.
      Grasshopper.CentralSettings.PreviewPointStyle = pointStyle
    End Try
    ' Checked after the Finally block, so it confirms the settings really were restored.
    Assert.Equal(before, settings())
    Assert.True(ribbon.Visible = before(0))
  End Sub

  <Fact>
  Public Sub FolderItemsOpenTheirFoldersThroughTheShell()
    Dim ed As GH_DocumentEditor = M.Editor()
    ' The shell's file opener, replaced by a script that writes down what it was asked to open.
    Dim bin As String = Path.Combine(Path.GetTempPath(), "gh_editor_opener_" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(bin)
    Dim record As String = Path.Combine(bin, "opened.txt")
    Dim opener As String = Path.Combine(bin, "xdg-open")
    ' The script appends its first argument, one line per call, to the record file; vbLf gives the
    ' Unix line endings sh expects.
    System.IO.File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & record & """" & vbLf)
    ' Made executable, and the wait ensures the change is done before any item is clicked.
    Process.Start("chmod", "+x """ & opener & """").WaitForExit()
    Dim savedPath As String = Environment.GetEnvironmentVariable("PATH")
    Environment.SetEnvironmentVariable("PATH", bin & ":" & savedPath)
    Try
      For Each name As String In {"mnuSettingsFolder", "mnuGHAFolder", "mnuUserObjectFolder", "mnuAutoSaveFolder"}
        M.Click(ed, name)
      Next
      ' Gives an empty array until the script has written its record for the first time.
      Dim opened As Func(Of String()) = Function() If(System.IO.File.Exists(record), System.IO.File.ReadAllLines(record), New String() {})
      ' The opener runs as separate processes, so the lines may appear after the clicks have
      ' returned; four lines are expected, one for each item.
      Assert.True(WaitFor(Function() opened().Length = 4), String.Join(";", opened()))
      Dim expected As String() = {Grasshopper.Folders.SettingsFolder, Grasshopper.Folders.DefaultAssemblyFolder, Grasshopper.Folders.DefaultUserObjectFolder, Grasshopper.Folders.AutoSaveFolder}
      ' Trailing slashes are trimmed and both lists are sorted, since the folder strings may
      ' differ in that slash and the processes can finish in any order.
      Assert.Equal(expected.Select(Function(f) f.TrimEnd("/"c)).OrderBy(Function(f) f), opened().Select(Function(f) f.TrimEnd("/"c)).OrderBy(Function(f) f))
    Finally
      ' PATH is restored before the folder is deleted, and both happen even if an assertion fails.
      Environment.SetEnvironmentVariable("PATH", savedPath)
      Directory.Delete(bin, True)
    End Try
  End Sub

  <Fact>
  Public Sub RemoteControlPanelItemShowsThePanelOfTheActiveDocument()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    ' The host's panel registry is keyed by the panel type's GUID.
    Dim id As Guid = GetType(Grasshopper.GUI.RemotePanel.RemoteControlPanel).GUID
    M.Click(ed, "mnuRemoteControlPanel")
    Try
      Assert.True(Rhino.UI.Panels.IsPanelVisible(id))
      Dim panel As Grasshopper.GUI.RemotePanel.RemoteControlPanel = DirectCast(Rhino.UI.Panels.GetPanel(id), Grasshopper.GUI.RemotePanel.RemoteControlPanel)
      ' The host shows the panel in a window of its own.
      Assert.True(panel.FindForm().Visible)
      ' The panel is bound to the document the canvas shows.
      Assert.Same(doc, panel.Document)
      Dim toolbar As ToolStrip = panel.Controls.OfType(Of ToolStrip)().Single()
      Dim button As Func(Of String, ToolStripItem) = Function(name) toolbar.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Name = name)
      ' Edit mode has to be on for the add-group button to change the layout.
      button("EditModeButton").PerformClick()
      button("AddGroupButton").PerformClick()
      ' The new group gets the default name "New Group".
      Assert.Equal("New Group", doc.RemotePanelLayout.Single().Name)
      button("PreviewWireframeButton").PerformClick()
      Assert.Equal(GH_PreviewMode.Wireframe, doc.PreviewMode)
      ' The wireframe button stays checked to show the mode in use.
      Assert.True(DirectCast(button("PreviewWireframeButton"), ToolStripButton).Checked)
      button("EditModeButton").PerformClick()
      ' A second click on the same item hides the panel again.
      M.Click(ed, "mnuRemoteControlPanel")
      Assert.False(Rhino.UI.Panels.IsPanelVisible(id))
      Assert.False(panel.FindForm().Visible)
    Finally
      ' The panel is closed even if an assertion fails, so later tests start without it.
      Rhino.UI.Panels.ClosePanel(id)
    End Try
  End Sub

  <Fact>
  Public Sub ScriptedCloseClosesTheActiveDocumentAndABadPathOpensNothing()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    ' A unique name that is never written, so the path surely does not exist.
    Dim missing As String = Path.Combine(Path.GetTempPath(), "missing_" & Guid.NewGuid().ToString("N") & ".gh")
    Dim output As New StringWriter()
    Dim saved As TextWriter = Console.Out
    ' The command reports the bad path on the console, so its output is captured.
    Console.SetOut(output)
    Try
      ' The command still returns True even though it opens nothing.
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Open " & missing))
    Finally
      ' The console is restored even when the command throws.
      Console.SetOut(saved)
    End Try
    Assert.Contains(missing & " is not a valid file path.", output.ToString())
    ' The document that was already shown stays on the canvas.
    Assert.Same(doc, M.Canvas.Document)

    Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Close"))
    ' The close removes the document from the document server, and the canvas moves to another
    ' document.
    Assert.DoesNotContain(doc, Grasshopper.Instances.DocumentServer)
    Assert.NotSame(doc, M.Canvas.Document)
  End Sub

  <Fact>
  Public Sub RefusalsLeaveTheDocumentAlone()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim p As IGH_Param() = M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document

    ' Find with no match warns and leaves nothing selected.
    M.WhenShown("Find",
      Sub(box)
        M.ControlOf(Of TextBox)(box, Function(t) True).Text = "nothing like it"
        ' Ampersands are stripped so a mnemonic caption such as "&OK" still matches.
        M.ControlOf(Of Button)(box, Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
      End Sub)
    M.Click(ed, "mnuFind")
    Assert.Equal("No objects match 'nothing like it'", ed.StatusBarEvent.Message)
    ' The message comes as a warning.
    Assert.Equal(GH_RuntimeMessageLevel.Warning, ed.StatusBarEvent.Type)
    Assert.Empty(doc.SelectedObjects())

    ' A user object is made of one object only.
    M.SelectOnly(doc, p(0), p(1))
    ' Records the title of the box shown, which proves the refusal appeared.
    Dim asked As String = Nothing
    M.WhenShown("User Object",
      Sub(box)
        asked = box.Text
        M.ControlOf(Of Button)(box, Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
      End Sub)
    M.Click(ed, "mnuCreateUserObject")
    Assert.Equal("User Object", asked)

    ' Cancel on the close question keeps the modified document open.
    doc.Modified()
    M.WhenShown("Close document", Sub(box) M.ControlOf(Of Button)(box, Function(b) b.Text.Replace("&", "") = "Cancel").PerformClick())
    M.Click(ed, "mnuClose")
    Assert.Same(doc, M.Canvas.Document)
    Assert.Contains(doc, Grasshopper.Instances.DocumentServer)
    ' Closed afterwards through the scripted command, so later tests do not find this document.
    Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Close"))
  End Sub

  ''' <summary>The item of that text in a sub menu, as the menu shows it when opened.</summary>
  Private Shared Function SubItem(ByVal ed As GH_DocumentEditor, ByVal menu As String, ByVal parent As String, ByVal text As String) As ToolStripItem
    ' Every menu item is searched by name, both the top menu and the sub menu that owns the item.
    Dim all As IEnumerable(Of ToolStripItem) = M.MenuItems(ed.Controls.OfType(Of MenuStrip)().Single().Items)
    Dim top As ToolStripMenuItem = DirectCast(all.Single(Function(i) i.Name = menu), ToolStripMenuItem)
    Dim owner As ToolStripMenuItem = DirectCast(all.Single(Function(i) i.Name = parent), ToolStripMenuItem)
    ' The top menu is opened before the sub menu, as a user would open them.
    top.ShowDropDown()
    owner.ShowDropDown()
    ' Nothing is returned when no item has that text; the check after the state is deleted relies
    ' on this.
    Dim item As ToolStripItem = owner.DropDownItems.Cast(Of ToolStripItem)().SingleOrDefault(Function(i) i.Text = text)
    ' The drop-downs are closed in the reverse order they were opened.
    owner.HideDropDown()
    top.HideDropDown()
    Return item
  End Function

  <Fact>
  Public Sub SaveStateThenRestoreAndDeleteIt()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    ' A slider keeps its value in a state (the plain numbers keep none).
    Dim slider As New Grasshopper.Kernel.Special.GH_NumberSlider()
    ' Attributes are created before the slider is added to the document.
    slider.CreateAttributes()
    doc.AddObject(slider, False)
    slider.SetSliderValue(0.4D)
    ' A state needs a name: OK without one is refused with a message, then the name is given.
    Dim refused As Boolean = False
    M.WhenShown("State Manager",
      Sub(dlg)
        M.ControlOf(Of TextBox)(dlg, Function(t) t.Name = "txtName").Text = ""
        ' Registered before OK is pressed, so the message box the empty name brings up is answered
        ' rather than left blocking the dialog.
        M.WhenShown("Missing name",
          Sub(box)
            refused = True
            M.ControlOf(Of Button)(box, Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
          End Sub)
        M.ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick()
        ' With a name given, the second OK is accepted and the state is stored.
        M.ControlOf(Of TextBox)(dlg, Function(t) t.Name = "txtName").Text = "base"
        M.ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick()
      End Sub)
    M.Click(ed, "mnuSaveState")
    Assert.True(refused)
    ' Exactly one state, and it is named "base".
    Assert.Equal({"base"}, doc.StateServer.Select(Function(st) st.Name).ToArray())

    ' The slider is moved away from 0.4 so the restore has something to undo.
    Assert.True(slider.SetSliderValue(0.8D))
    SubItem(ed, "mnuSolution", "mnuRestoreState", "base").PerformClick()
    ' Restoring "base" brings back the value stored with it.
    Assert.Equal(0.4D, slider.CurrentValue)

    SubItem(ed, "mnuSolution", "mnuDeleteState", "base").PerformClick()
    Assert.Equal(0, doc.StateServer.Count)
    ' Once deleted, the state no longer appears in the restore sub menu.
    Assert.Null(SubItem(ed, "mnuSolution", "mnuRestoreState", "base"))
  End Sub

  <Fact>
  Public Sub InsertAddsTheObjectsOfAFileUnderNewIds()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim p As IGH_Param() = M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    Dim file As String = Path.Combine(Path.GetTempPath(), "insert_" & Guid.NewGuid().ToString("N") & ".gh")
    ' The current document is saved and then inserted into itself.
    Assert.True(New GH_DocumentIO(doc).Save(file))
    Try
      ' The file dialog's answer is registered before the click that opens it.
      M.AnswerFileDialog("Insert…", file)
      M.Click(ed, "mnuInsertCluster")
      Assert.Same(doc, M.Canvas.Document)
      ' Three original objects plus three inserted.
      Assert.Equal(6, doc.ObjectCount)
      ' The inserted objects are the ones left selected.
      Dim inserted As IGH_DocumentObject() = doc.SelectedObjects().ToArray()
      Assert.Equal({"numa", "numb", "numc"}, inserted.Select(Function(o) o.NickName).ToArray())
      ' None of the inserted objects reuses an instance id of the originals.
      Assert.DoesNotContain(inserted, Function(o) p.Any(Function(q) q.InstanceGuid = o.InstanceGuid))
    Finally
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub CreatePlacesTheBestMatchAndWidgetsMenuSwitchesAWidget()
    Dim ed As GH_DocumentEditor = M.Editor()
    ' A new, empty document, so the single object found below is the one placed.
    M.Click(ed, "mnuNewDocument")
    M.WhenShown("Create",
      Sub(box)
        M.ControlOf(Of TextBox)(box, Function(t) True).Text = "Number"
        M.ControlOf(Of Button)(box, Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
      End Sub)
    M.Click(ed, "mnuCreate")
    Dim placed As IGH_DocumentObject = M.Canvas.Document.Objects.Single()
    Assert.Contains("Number", placed.Name)

    ' The first widget's visibility is switched through its item in the Widgets sub menu and put
    ' back at the end.
    Dim widget As Grasshopper.GUI.Widgets.IGH_Widget = M.Canvas.Widgets.First()
    Dim visible As Boolean = widget.Visible
    SubItem(ed, "mnuDisplay", "mnuWidgets", widget.Name).PerformClick()
    Assert.Equal(Not visible, widget.Visible)
    widget.Visible = visible
  End Sub

  <Fact>
  Public Sub UndoHistoryItemOpensTheBrowserOnTheCanvas()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.NewChain(ed)
    M.Click(ed, "mnuUndoServer")
    Dim browser As GH_UndoServerBrowser = Application.OpenForms.OfType(Of GH_UndoServerBrowser)().Single(Function(f) f.Visible)
    Try
      Assert.Same(M.Canvas, browser.Canvas)
      ' The browser belongs to the editor window.
      Assert.Same(ed, browser.Owner)
    Finally
      browser.Close()
    End Try
  End Sub

  <Fact>
  Public Sub DoubleClickOnAGradientOpensTheGradientEditorOnIt()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.Click(ed, "mnuNewDocument")
    Dim gradient As New Grasshopper.GUI.Gradient.GH_GradientControl()
    gradient.CreateAttributes()
    gradient.Attributes.Pivot = New PointF(100, 100)
    M.Canvas.Document.AddObject(gradient, False)
    ' Layout is refreshed so the bounds used for the double click are current.
    gradient.Attributes.ExpireLayout()
    gradient.Attributes.PerformLayout()
    ' The grip count before any edit, for comparison at the end.
    Dim grips As Integer = gradient.Gradient.GripCount
    Dim doubleClick As Action =
      Sub()
        ' The centre of the gradient is projected from canvas units into the control's pixels,
        ' where mouse events are given.
        Dim at As PointF = M.Canvas.Viewport.ProjectPoint(Centre(gradient.Attributes.Bounds))
        Dim args As New MouseEventArgs(MouseButtons.Left, 2, CInt(at.X), CInt(at.Y), 0)
        GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(M.Canvas, {args})
      End Sub
    ' The editor works on a copy: Cancel leaves the gradient as it was, OK takes the edit.
    For Each button As String In {"btnCancel", "btnOK"}
      ' Reset on each round, so each button's round proves the editor opened.
      Dim shown As Boolean = False
      M.WhenShown("Gradient Editor",
        Sub(dlg)
          shown = True
          DirectCast(dlg, GH_GradientEditor).Gradient.AddGrip(New Grasshopper.GUI.Gradient.GH_Grip(0.37, Color.Magenta))
          M.ControlOf(Of Button)(dlg, Function(b) b.Name = button).PerformClick()
        End Sub)
      doubleClick()
      Assert.True(shown, button)
    Next
    ' Only the OK round took effect: one grip more, not two.
    Assert.Equal(grips + 1, gradient.Gradient.GripCount)
    ' Colours are compared as ARGB values because Color equality also compares how a colour was
    ' made, such as a named colour against an unnamed one.
    Assert.Equal(Color.Magenta.ToArgb(), gradient.Gradient.ColourAt(0.37).ToArgb())
  End Sub

  <Fact>
  Public Sub EditMenuEnablesSelectionItemsOnlyWithASelectionAndResetFreesTheCanvas()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim p As IGH_Param() = M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    Dim all As IEnumerable(Of ToolStripItem) = M.MenuItems(ed.Controls.OfType(Of MenuStrip)().Single().Items)
    Dim edit As ToolStripMenuItem = DirectCast(all.Single(Function(i) i.Name = "mnuEdit"), ToolStripMenuItem)
    Dim item As Func(Of String, ToolStripItem) = Function(name) all.Single(Function(i) i.Name = name)
    ' Passing no objects clears the selection.
    M.SelectOnly(doc)
    edit.ShowDropDown()
    ' With nothing selected, the opened menu disables the selection items, and Undo is disabled as
    ' well.
    Assert.False(item("mnuCut").Enabled)
    Assert.False(item("mnuDelete").Enabled)
    Assert.False(item("mnuUndo").Enabled)
    edit.HideDropDown()
    ' Closed, the items are enabled again so their shortcut keys reach the handlers.
    Assert.True(item("mnuCut").Enabled)
    M.SelectOnly(doc, p(0))
    edit.ShowDropDown()
    Assert.True(item("mnuCut").Enabled)
    Assert.True(item("mnuGroupSelection").Enabled)
    edit.HideDropDown()

    ' The canvas is disabled first, so the reset can be seen enabling it again.
    M.Canvas.Enabled = False
    M.Click(ed, "mnuResetCanvas")
    Assert.True(M.Canvas.Enabled)
    Assert.Null(M.Canvas.ActiveInteraction)
  End Sub

  <Fact>
  Public Sub OpenOffersTheAutoSavedCopyLeftBehindAndOpensItUnderTheFilePath()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim file As String = Path.Combine(Path.GetTempPath(), "recover_" & Guid.NewGuid().ToString("N") & ".gh")
    ' The path where the document looks for an auto-saved copy of that file.
    Dim autosave As String = Grasshopper.Folders.AutoSaveFolder & GH_Document.AutoSaveFileName(file)
    Dim saved As New GH_Document()
    ' The file on disk holds "saved" and the auto-saved copy holds "newer", so the document opened
    ' shows which one was used.
    saved.AddObject(New Param_Number() With {.NickName = "saved"}, False)
    Assert.True(New GH_DocumentIO(saved).Save(file))
    ' The copy an earlier session saved automatically and never cleaned up.
    Dim newer As New GH_Document()
    newer.AddObject(New Param_Number() With {.NickName = "newer"}, False)
    Assert.True(New GH_DocumentIO(newer).Save(autosave))
    Try
      M.WhenShown("Last Chance Recovery", Sub(dlg) M.ControlOf(Of Button)(dlg, Function(b) b.Name = "ButtonOpenRecovery").PerformClick())
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Open " & file))
      Dim doc As GH_Document = M.Canvas.Document
      Assert.Equal("newer", doc.Objects.Single().NickName)
      Assert.Equal(file, doc.FilePath)
      ' The recovered content differs from the file on disk, so the document is left marked
      ' modified.
      Assert.True(doc.IsModified)
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Close"))
    Finally
      ' Both files are removed whichever way the test ends.
      For Each f As String In {file, autosave}
        If System.IO.File.Exists(f) Then System.IO.File.Delete(f)
      Next
    End Try
  End Sub

  <Fact>
  Public Sub OpenDiscardsTheAutoSavedCopyWhenToldToAndOpensTheFile()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim file As String = Path.Combine(Path.GetTempPath(), "discard_" & Guid.NewGuid().ToString("N") & ".gh")
    Dim autosave As String = Grasshopper.Folders.AutoSaveFolder & GH_Document.AutoSaveFileName(file)
    Dim saved As New GH_Document()
    saved.AddObject(New Param_Number() With {.NickName = "saved"}, False)
    Assert.True(New GH_DocumentIO(saved).Save(file))
    Dim newer As New GH_Document()
    newer.AddObject(New Param_Number() With {.NickName = "newer"}, False)
    Assert.True(New GH_DocumentIO(newer).Save(autosave))
    Try
      ' The discarded copy is removed, so it is not offered again, and the file itself is opened.
      M.WhenShown("Last Chance Recovery", Sub(dlg) M.ControlOf(Of Button)(dlg, Function(b) b.Name = "ButtonIgnoreRecovery").PerformClick())
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Open " & file))
      Assert.Equal("saved", M.Canvas.Document.Objects.Single().NickName)
      ' The discarded copy is deleted from the auto-save folder.
      Assert.False(System.IO.File.Exists(autosave))
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Close"))
    Finally
      For Each f As String In {file, autosave}
        If System.IO.File.Exists(f) Then System.IO.File.Delete(f)
      Next
    End Try
  End Sub

  <Fact>
  Public Sub VersionHistoryItemOpensItsWindow()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.Click(ed, "mnuVersionHistory")
    Dim history As GH_VersionHistoryForm = Application.OpenForms.OfType(Of GH_VersionHistoryForm)().Single(Function(f) f.Visible)
    Try
      ' The history window belongs to the editor window.
      Assert.Same(ed, history.Owner)
    Finally
      history.Close()
    End Try
  End Sub

  ''' <summary>Drags the data over the canvas and drops it at a point of the canvas control; gives the effect offered.</summary>
  Private Shared Function DropOnCanvas(ByVal data As DataObject, ByVal at As Point) As DragDropEffects
    ' DragEventArgs carries screen coordinates, so the control point is converted.
    Dim screen As Point = M.Canvas.PointToScreen(at)
    ' The drag offers Copy and starts with no effect chosen; the canvas sets the effect during the
    ' enter.
    Dim args As New DragEventArgs(data, 0, screen.X, screen.Y, DragDropEffects.Copy, DragDropEffects.None)
    Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    GetType(Control).GetMethod("OnDragEnter", flags).Invoke(M.Canvas, {args})
    ' The drop follows only when the enter accepted the data, as a real drag would run it.
    If args.Effect <> DragDropEffects.None Then GetType(Control).GetMethod("OnDragDrop", flags).Invoke(M.Canvas, {args})
    ' Messages are pumped so any work the drop posts runs before the result is read.
    Application.DoEvents()
    Return args.Effect
  End Function

  <Fact>
  Public Sub DropsOnTheCanvasPlaceARibbonObjectAndMergeAFile()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.NewChain(ed)
    Dim doc As GH_Document = M.Canvas.Document
    ' The ribbon drags an object as the text of its component id.
    Dim id As Guid = New Param_Integer().ComponentGuid
    ' Dropped at control pixel (200, 200); the object has to be placed under that point.
    Assert.Equal(DragDropEffects.Copy, DropOnCanvas(New DataObject(DataFormats.Text, id.ToString()), New Point(200, 200)))
    Dim placed As IGH_DocumentObject = doc.Objects.OfType(Of Param_Integer)().Single()
    placed.Attributes.PerformLayout()
    ' The drop point is unprojected into canvas units before it is tested against the bounds.
    Assert.True(placed.Attributes.Bounds.Contains(M.Canvas.Viewport.UnprojectPoint(New PointF(200, 200))), placed.Attributes.Bounds.ToString())
    ' Text that names no object is refused.
    Assert.Equal(DragDropEffects.None, DropOnCanvas(New DataObject(DataFormats.Text, "no object"), New Point(200, 200)))

    ' A dropped file asks what to do with it; Merge adds its objects to the document.
    Dim file As String = Path.Combine(Path.GetTempPath(), "dropped_" & Guid.NewGuid().ToString("N") & ".gh")
    Dim other As New GH_Document()
    other.AddObject(New Param_Number() With {.NickName = "dropped"}, False)
    Assert.True(New GH_DocumentIO(other).Save(file))
    Try
      M.WhenShown("File Options",
        Sub(dlg)
          ' Merge is chosen so the file's objects join the open document instead of opening a new
          ' one.
          M.ControlOf(Of RadioButton)(dlg, Function(r) r.Name = "optMerge").Checked = True
          M.ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick()
        End Sub)
      ' FileDrop data is an array of paths; here it holds a single file.
      Assert.Equal(DragDropEffects.Copy, DropOnCanvas(New DataObject(DataFormats.FileDrop, New String() {file}), New Point(300, 300)))
      Assert.Same(doc, M.Canvas.Document)
      ' The three chain numbers are followed by the dropped one, all in the same document.
      Assert.Equal({"numa", "numb", "numc", "dropped"}, doc.Objects.OfType(Of Param_Number)().Select(Function(o) o.NickName).ToArray())
    Finally
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
    End Try
  End Sub

End Class
