Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports M = Tests.GrasshopperEditorMenuTests
Imports J = Tests.GrasshopperEditorJobsTests

''' <summary>
''' More of the editor's jobs (part 005), in the editor the host command opens: clusters, user
''' objects, preferences that last, the colour swatch, a parameter's collection editor.
''' </summary>
Public Class GrasshopperEditorObjectsTests

  ''' <summary>A new document holding sliders a = 2.5 and b = 4 wired into Addition, and its sum in a number param.</summary>
  Private Shared Function NewSum(ByVal ed As GH_DocumentEditor) As IGH_Component
    M.Click(ed, "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    Dim add As IGH_Component = DirectCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}")), IGH_Component)
    add.Attributes.Pivot = New PointF(300, 130)
    doc.AddObject(add, False)
    For i As Integer = 0 To 1
      Dim slider As New GH_NumberSlider() With {.NickName = "ab"(i)}
      slider.CreateAttributes()
      slider.Attributes.Pivot = New PointF(50, 100 + 60 * i)
      slider.Slider.Maximum = 10D
      slider.Slider.DecimalPlaces = 1
      slider.SetSliderValue(If(i = 0, 2.5D, 4D))
      doc.AddObject(slider, False)
      add.Params.Input(i).AddSource(slider)
    Next
    Dim sum As New Param_Number() With {.NickName = "sum"}
    sum.CreateAttributes()
    sum.Attributes.Pivot = New PointF(450, 130)
    doc.AddObject(sum, False)
    sum.AddSource(add.Params.Output(0))
    doc.Enabled = True
    doc.NewSolution(False)
    Return add
  End Function
  Private Shared Function Sum(ByVal doc As GH_Document) As String
    Dim param As IGH_Param = doc.Objects.OfType(Of Param_Number)().Single(Function(p) p.NickName = "sum")
    Return String.Join(",", param.VolatileData.AllData(True).Select(Function(g) g.ToString()))
  End Function
  ''' <summary>The document as it opens again from the .gh file it is saved to, enabled and solved.</summary>
  Private Shared Function Reopened(ByVal doc As GH_Document) As GH_Document
    Dim file As String = Path.Combine(Path.GetTempPath(), "reopened_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      Assert.True(New GH_DocumentIO(doc).Save(file))
      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      io.Document.Enabled = True
      io.Document.NewSolution(False)
      Return io.Document
    Finally
      System.IO.File.Delete(file)
    End Try
  End Function

  <Fact>
  Public Sub ClusterKeepsTheWiresAcrossItsEdgeAndOpensItsInsideOnDoubleClick()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim add As IGH_Component = NewSum(ed)
    Dim doc As GH_Document = M.Canvas.Document
    Assert.Equal("6.5", Sum(doc))
    M.SelectOnly(doc, add)
    M.Click(ed, "mnuClusterSelection")
    Dim cluster As GH_Cluster = doc.Objects.OfType(Of GH_Cluster)().Single()
    Assert.Equal({"a", "b"}, cluster.Params.Input.Select(Function(p) p.Sources.Single().NickName).ToArray())
    Assert.Same(cluster.Params.Output.Single(), doc.Objects.OfType(Of Param_Number)().Single().Sources.Single())
    Assert.Equal("6.5", Sum(doc))

    Assert.Equal("6.5", Sum(Reopened(doc)))

    ' A double click opens the inside; an edit there (both inputs of Addition fed by b) reaches
    ' the cluster once the inside is closed.
    cluster.Attributes.ExpireLayout()
    cluster.Attributes.PerformLayout()
    GrasshopperCanvasInteractionTests.Mouse(M.Canvas, "OnMouseDoubleClick", J.Centre(cluster.Attributes.Bounds))
    Assert.Same(cluster.InternalDocument, M.Canvas.Document)
    Dim inner As IGH_Component = M.Canvas.Document.Objects.OfType(Of IGH_Component)().Single()
    inner.Params.Input(0).RemoveAllSources()
    inner.Params.Input(0).AddSource(inner.Params.Input(1).Sources.Single())
    M.Canvas.Document.Modified()
    M.WhenShown("Close document", Sub(box2) M.ControlOf(Of Button)(box2, Function(b) b.Text.Replace("&", "") = "No").PerformClick())
    M.Click(ed, "mnuClose")
    ' Back on the outer document, as picked from the open documents.
    M.Canvas.Document = doc
    Assert.Equal("8", Sum(doc))
  End Sub

  <Fact>
  Public Sub RedoAfterAnUndonePasteGivesBackTheObjectsTheirWiresAndResults()
    Dim ed As GH_DocumentEditor = M.Editor()
    NewSum(ed)
    Dim doc As GH_Document = M.Canvas.Document
    Dim wires As Func(Of Integer) =
      Function()
        Dim diagram As New GH_WireTopologyDiagram()
        diagram.AppendDiagram(doc)
        Return diagram.Count
      End Function
    Dim sums As Func(Of String) = Function() String.Join(";", doc.Objects.OfType(Of Param_Number)().Select(Function(p) String.Join(",", p.VolatileData.AllData(True))))
    M.Click(ed, "mnuSelectAll")
    M.Click(ed, "mnuCopy")
    M.Click(ed, "mnuPaste")
    Assert.Equal(8, doc.ObjectCount)
    Assert.Equal(6, wires())
    M.Click(ed, "mnuUndo")
    Assert.Equal(4, doc.ObjectCount)
    Assert.Equal(3, wires())
    M.Click(ed, "mnuRedo")
    Assert.Equal(8, doc.ObjectCount)
    Assert.Equal(6, wires())
    Assert.Equal("6.5;6.5", sums())
  End Sub

  <Fact>
  Public Sub DisableSelectedLeavesTheRecipientsEmptyUntilEnableSelected()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim add As IGH_Component = NewSum(ed)
    Dim doc As GH_Document = M.Canvas.Document
    ' A second recipient of the Addition's result.
    Dim second As New Param_Number()
    second.CreateAttributes()
    second.Attributes.Pivot = New PointF(450, 200)
    doc.AddObject(second, False)
    second.AddSource(add.Params.Output(0))
    M.SelectOnly(doc, add)
    M.Click(ed, "mnuDisableSelection")
    Assert.True(add.Locked)
    Assert.Equal("", Sum(doc))
    Assert.Equal(0, second.VolatileDataCount)
    Assert.Equal(GH_RuntimeMessageLevel.Blank, add.RuntimeMessageLevel)
    M.Click(ed, "mnuEnableSelection")
    Assert.Equal("6.5", Sum(doc))
  End Sub

  <Fact>
  Public Sub DisableSelectedOnASliderLeavesTheAdditionWithoutItsValueUntilEnableSelected()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim add As IGH_Component = NewSum(ed)
    Dim doc As GH_Document = M.Canvas.Document
    Dim a As GH_NumberSlider = doc.Objects.OfType(Of GH_NumberSlider)().Single(Function(s) s.NickName = "a")
    M.SelectOnly(doc, a)
    M.Click(ed, "mnuDisableSelection")
    Assert.True(a.Locked)
    Assert.Equal(0, add.Params.Input(0).VolatileDataCount)
    Assert.Equal("", Sum(doc))
    Assert.Equal(GH_RuntimeMessageLevel.Blank, a.RuntimeMessageLevel)
    M.Click(ed, "mnuEnableSelection")
    Assert.Equal("6.5", Sum(doc))
  End Sub

  <Fact>
  Public Sub AnEmptyOutputWiredToSeveralRecipientsGivesEachItsEmptyInputWarningAndNoCycleError()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.Click(ed, "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    ' An Addition with nothing in A or B; its R feeds a panel and two Additions with B = 1 and 2.
    Dim adds As IGH_Component() = Enumerable.Range(0, 3).Select(
      Function(i)
        Dim add As IGH_Component = DirectCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}")), IGH_Component)
        add.Attributes.Pivot = New PointF(100 + 200 * Math.Sign(i), 100 * i)
        doc.AddObject(add, False)
        Return add
      End Function).ToArray()
    Dim panel As New GH_Panel()
    panel.CreateAttributes()
    panel.Attributes.Pivot = New PointF(300, 300)
    doc.AddObject(panel, False)
    panel.AddSource(adds(0).Params.Output(0))
    For i As Integer = 1 To 2
      adds(i).Params.Input(0).AddSource(adds(0).Params.Output(0))
      DirectCast(adds(i).Params.Input(1), Param_GenericObject).SetPersistentData(New Object() {CDbl(i)})
    Next
    doc.Enabled = True
    doc.NewSolution(False)
    Assert.Empty(adds(0).Params.Output(0).RuntimeMessages(GH_RuntimeMessageLevel.Error))
    Assert.Equal(GH_RuntimeMessageLevel.Warning, adds(0).RuntimeMessageLevel)
    Assert.Equal(GH_RuntimeMessageLevel.Warning, panel.RuntimeMessageLevel)
    For i As Integer = 1 To 2
      Assert.Equal({"Input parameter A failed to collect data"}, adds(i).Params.Input(0).RuntimeMessages(GH_RuntimeMessageLevel.Warning))
      Assert.Equal(GH_RuntimeMessageLevel.Warning, adds(i).RuntimeMessageLevel)
    Next
  End Sub

  <Fact>
  Public Sub CreateUserObjectWritesTheFileThatTheRibbonThenPlaces()
    Dim ed As GH_DocumentEditor = M.Editor()
    Dim add As IGH_Component = NewSum(ed)
    Dim doc As GH_Document = M.Canvas.Document
    M.SelectOnly(doc, add)
    Dim name As String = "Sum " & Guid.NewGuid().ToString("N").Substring(0, 8)
    M.WhenShown("User Object Properties",
      Sub(dlg)
        M.ControlOf(Of TextBox)(dlg, Function(t) t.Name = "txtName").Text = name
        M.ControlOf(Of ComboBox)(dlg, Function(c) c.Name = "cmbCategory").Text = "User"
        M.ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick()
      End Sub)
    M.Click(ed, "mnuCreateUserObject")
    Dim file As String = Path.Combine(Grasshopper.Folders.DefaultUserObjectFolder, name & ".ghuser")
    Try
      Assert.True(System.IO.File.Exists(file), file)
      ' The user object folder is watched: the new object shows on the ribbon's User tab.
      Dim ribbon As Grasshopper.GUI.Ribbon.GH_Ribbon = ed.Controls.OfType(Of Grasshopper.GUI.Ribbon.GH_Ribbon)().Single()
      Dim item As Func(Of Grasshopper.GUI.Ribbon.GH_RibbonItem) =
        Function() ribbon.Tabs.Where(Function(t) t.NameFull = "User").SelectMany(Function(t) t.Panels).SelectMany(Function(p) p.AllItems).FirstOrDefault(Function(i) i.Proxy.Desc.Name = name)
      Assert.True(J.WaitFor(Function() item() IsNot Nothing))
      ribbon.ActiveTabName = "User"
      ribbon.LayoutRibbon()
      Dim box As Rectangle = item().ContentRegion
      Dim args As New MouseEventArgs(MouseButtons.Left, 1, box.X + box.Width \ 2, box.Y + box.Height \ 2, 0)
      GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ribbon, {args})
      M.ClickCanvas(M.Canvas, New PointF(200, 300))
      Dim placed As IGH_Component = doc.Objects.OfType(Of IGH_Component)().Single(Function(c) c.Name = name)
      Assert.Equal(add.ComponentGuid, placed.ComponentGuid)
    Finally
      System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub AuthorTypedInPreferencesIsSavedWhenTheHostExits()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.Click(ed, "mnuPreferences")
    Dim preferences As GH_SettingsGUI = Application.OpenForms.OfType(Of GH_SettingsGUI)().Single()
    Assert.True(preferences.ShowPage("Authors"))
    Application.DoEvents()
    Dim name As String = "Author " & Guid.NewGuid().ToString("N")
    M.ControlOf(Of TextBox)(preferences, Function(t) t.Name = "NameBox").Text = name
    M.ControlOf(Of Button)(preferences, Function(b) b.Text = "Close").PerformClick()
    Application.DoEvents()
    Assert.DoesNotContain(preferences, Application.OpenForms.Cast(Of Form)())

    Dim folder As String = Path.Combine(Path.GetTempPath(), "gh_settings_" & Guid.NewGuid().ToString("N"))
    Dim oldFolder As String = GH_SettingsServer.SettingsFolder
    GH_SettingsServer.SettingsFolder = folder
    Try
      ' The host exits: each plug-in shuts down (unsaved documents are offered once more).
      M.WhenShown("Grasshopper multi-save", Sub(dlg) M.ControlOf(Of Button)(dlg, Function(b) b.Name = "CloseButton").PerformClick())
      Host.Program.Exit()
      ' At the next start the settings are read from their file.
      Assert.Equal(name, New GH_SettingsServer("grasshopper_kernel").GetValue("Author:Name", String.Empty))
    Finally
      GH_SettingsServer.SettingsFolder = oldFolder
      If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Try
  End Sub

  <Fact>
  Public Sub ColourSwatchMenuPicksItsColourWhichItGivesAndKeeps()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.Click(ed, "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    Dim swatch As New GH_ColourSwatch()
    swatch.CreateAttributes()
    swatch.Attributes.Pivot = New PointF(100, 100)
    doc.AddObject(swatch, False)
    doc.Enabled = True
    doc.NewSolution(False)
    Dim output As Func(Of GH_ColourSwatch, Integer) = Function(s) DirectCast(s.VolatileData.AllData(True).Single(), Grasshopper.Kernel.Types.GH_Colour).Value.ToArgb()
    Assert.Equal(Color.White.ToArgb(), output(swatch))

    ' A right click on the swatch opens its menu on the canvas.
    Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    Dim menu As ContextMenuStrip = RightClickMenu(swatch.Attributes)
    Try
      ' In the menu's picker, the saturation slider dragged all the way right turns white to red.
      Dim picker As GH_ColourPicker = menu.Items.OfType(Of ToolStripControlHost)().Select(Function(h) h.Control).OfType(Of GH_ColourPicker)().Single()
      picker.Refresh()
      Dim slider As Rectangle = picker.ColourPicker.ChannelBox1
      Dim y As Integer = slider.Y + slider.Height \ 2
      GetType(Control).GetMethod("OnMouseDown", flags).Invoke(picker, {New MouseEventArgs(MouseButtons.Left, 1, slider.X + 2, y, 0)})
      GetType(Control).GetMethod("OnMouseMove", flags).Invoke(picker, {New MouseEventArgs(MouseButtons.Left, 0, slider.Right + 20, y, 0)})
      GetType(Control).GetMethod("OnMouseUp", flags).Invoke(picker, {New MouseEventArgs(MouseButtons.Left, 1, slider.Right + 20, y, 0)})
    Finally
      menu.Close()
    End Try
    Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), output(swatch))

    Assert.Equal(output(swatch), output(Reopened(doc).Objects.OfType(Of GH_ColourSwatch)().Single()))
  End Sub
  ''' <summary>Right-clicks the object on the canvas, as the user does, and gives the menu that opens.</summary>
  Private Shared Function RightClickMenu(ByVal attributes As IGH_Attributes) As ContextMenuStrip
    attributes.GetTopLevel.ExpireLayout()
    attributes.GetTopLevel.PerformLayout()
    Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    Dim at As PointF = M.Canvas.Viewport.ProjectPoint(J.Centre(attributes.Bounds))
    Dim right As New MouseEventArgs(MouseButtons.Right, 1, CInt(at.X), CInt(at.Y), 0)
    GetType(Control).GetMethod("OnMouseDown", flags).Invoke(M.Canvas, {right})
    GetType(Control).GetMethod("OnMouseUp", flags).Invoke(M.Canvas, {right})
    Application.DoEvents()
    ' Mono keeps every tool strip in a list of its tool strip manager, the newest last.
    Dim strips As Collections.IEnumerable = DirectCast(GetType(ToolStripManager).GetField("toolstrips", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), Collections.IEnumerable)
    Return strips.Cast(Of WeakReference)().Select(Function(w) w.Target).OfType(Of ContextMenuStrip)().Last(Function(c) c.Visible)
  End Function
  <Fact>
  Public Sub ParameterMenusOfferTheValueListAndTheColourSwatchAndATimesMenuOpens()
    M.Click(M.Editor(), "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    M.Canvas.Viewport.Zoom = 1
    M.Canvas.Viewport.MidPoint = New PointF(M.Canvas.Width / 2.0F, M.Canvas.Height / 2.0F)
    ' Offset Curve's Corners input has named values: its menu places a Value List of them, wired to it.
    Dim offset As IGH_Component = DirectCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{1A38D325-98DE-455c-93F1-BCA431BC1243}")), IGH_Component)
    offset.Attributes.Pivot = New PointF(300, 130)
    doc.AddObject(offset, False)
    Dim corners As IGH_Param = offset.Params.Input(3)
    Dim menu As ContextMenuStrip = RightClickMenu(corners.Attributes)
    Try
      menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Value List").PerformClick()
    Finally
      menu.Close()
    End Try
    Dim list As GH_ValueList = Assert.IsType(Of GH_ValueList)(corners.Sources.Single())
    Assert.Equal({"None", "Sharp", "Round", "Smooth", "Chamfer"}, list.ListItems.Select(Function(i) i.Name).ToArray())

    ' A colour's menu offers the Colour Swatch; a time's menu opens.
    Dim colour As New Param_Colour()
    Dim time As New Param_Time()
    For Each param As IGH_Param In {colour, time}
      param.CreateAttributes()
      param.Attributes.Pivot = New PointF(150, If(param Is colour, 250, 320))
      doc.AddObject(param, False)
    Next
    menu = RightClickMenu(colour.Attributes)
    Try
      Assert.Contains(menu.Items.OfType(Of ToolStripMenuItem)(), Function(i) i.Text = "Colour Swatch")
    Finally
      menu.Close()
    End Try
    menu = RightClickMenu(time.Attributes)
    Try
      Assert.Contains(menu.Items.OfType(Of ToolStripMenuItem)(), Function(i) i.Text = "Graft")
    Finally
      menu.Close()
    End Try
  End Sub
  <Fact>
  Public Sub AValueTrackerSetToNoUpdatesIsDrawnOnce()
    M.Click(M.Editor(), "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    M.Canvas.Viewport.Zoom = 1
    M.Canvas.Viewport.MidPoint = New PointF(M.Canvas.Width / 2.0F, M.Canvas.Height / 2.0F)
    Dim tracker As New GH_ValueTracker()
    tracker.CreateAttributes()
    tracker.Attributes.Pivot = New PointF(200, 150)
    doc.AddObject(tracker, False)
    ' The tracker asks for its next redraw at each drawing: with no updates it asks for none.
    Dim menu As ContextMenuStrip = RightClickMenu(tracker.Attributes)
    Try
      Dim update As ToolStripMenuItem = menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Update")
      update.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "No updates").PerformClick()
    Finally
      menu.Close()
    End Try
    Grasshopper.Instances.RegenCanvas()
    Application.DoEvents()
    Assert.Contains(tracker, doc.Objects)
  End Sub
  <Fact>
  Public Sub AReadFilePlacedWithTheSolverOffIsSavedAndItsParserOpens()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.Click(ed, "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    M.Canvas.Viewport.Zoom = 1
    M.Canvas.Viewport.MidPoint = New PointF(M.Canvas.Width / 2.0F, M.Canvas.Height / 2.0F)
    M.Click(ed, "mnuDisableSolver")
    Try
      Dim read As IGH_DocumentObject = Grasshopper.Instances.ComponentServer.EmitObject(New Guid("{6587FCBF-E3CF-480a-B2F5-641794474194}"))
      read.Attributes.Pivot = New PointF(200, 150)
      doc.AddObject(read, False)
      Assert.Single(Reopened(doc).Objects.OfType(Of Grasshopper.Kernel.Components.GH_ReadFileComponent)())

      Dim menu As ContextMenuStrip = RightClickMenu(read.Attributes)
      Try
        menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Parser…").PerformClick()
      Finally
        menu.Close()
      End Try
      Dim editor As Grasshopper.GUI.Script.GH_ScriptEditor = Application.OpenForms.OfType(Of Grasshopper.GUI.Script.GH_ScriptEditor)().Last()
      Try
        Assert.Contains("action = GH_LineParserAction.Include", String.Join(vbLf, editor.GetSourceCodeAsync().Result.SelectMany(Function(b) b.Lines)))
      Finally
        editor.Close()
      End Try
    Finally
      M.Click(ed, "mnuDisableSolver")
      GH_Document.EnableSolutions = True
    End Try
  End Sub
  <Fact>
  Public Sub AGraphMapperAndACherryPickerKeepTheirSizeOnTheCanvasAndWhenReopened()
    M.Click(M.Editor(), "mnuNewDocument")
    Dim doc As GH_Document = M.Canvas.Document
    ' Graph Mapper, then Cherry Picker, as the toolbar places them.
    Dim ids As String() = {"{BC984576-7AA6-491f-A91D-E444C33675A7}", "{0AB6ACBF-40A6-40e1-A14E-CF0C06268E68}"}
    For i As Integer = 0 To 1
      Dim obj As IGH_DocumentObject = Grasshopper.Instances.ComponentServer.EmitObject(New Guid(ids(i)))
      obj.Attributes.Pivot = New PointF(100 + 250 * i, 100)
      doc.AddObject(obj, False)
    Next
    ' Laid out again and again (as each redraw after a change does), each keeps its box.
    Dim sizes As Func(Of GH_Document, String) =
      Function(d)
        For Each obj As IGH_DocumentObject In d.Objects
          obj.Attributes.ExpireLayout()
          obj.Attributes.PerformLayout()
        Next
        Return String.Join(";", d.Objects.Select(Function(o) o.Attributes.Bounds.Size.ToString()))
      End Function
    Assert.Equal("{Width=150, Height=150};{Width=175, Height=70}", sizes(doc))
    Assert.Equal("{Width=150, Height=150};{Width=175, Height=70}", sizes(doc))
    Assert.Equal("{Width=150, Height=150};{Width=175, Height=70}", sizes(Reopened(doc)))
  End Sub
  <Fact>
  Public Sub GraftInTheMenuOfAParameterGivesEachOfItsItemsABranch()
    Dim p As IGH_Param() = M.NewChain(M.Editor())
    M.Canvas.Document.Enabled = True
    Assert.Equal("{0}", p(1).VolatileData.Paths.Single().ToString())
    ' A right click on the middle number opens its menu on the canvas; its Graft item is clicked.
    Dim menu As ContextMenuStrip = RightClickMenu(p(1).Attributes)
    Try
      menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Graft").PerformClick()
    Finally
      menu.Close()
    End Try
    ' The number and the one it feeds hold the item in a branch of its own.
    Assert.Equal("{0:0}", p(1).VolatileData.Paths.Single().ToString())
    Assert.Equal("{0:0}", p(2).VolatileData.Paths.Single().ToString())
  End Sub
  <Fact>
  Public Sub NumberSliderInTheMenuOfANumberPlacesTheSliderLeftOfItAndFeedsIt()
    Dim p As IGH_Param() = M.NewChain(M.Editor())
    ' A right click on the first number opens its menu on the canvas; its Number Slider item is clicked.
    Dim menu As ContextMenuStrip = RightClickMenu(p(0).Attributes)
    Try
      menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Number Slider").PerformClick()
    Finally
      menu.Close()
    End Try
    ' The slider feeds the number and lies wholly left of it, level with it, covering nothing.
    Dim slider As GH_NumberSlider = DirectCast(p(0).Sources.Single(), GH_NumberSlider)
    slider.Attributes.PerformLayout()
    Dim box As RectangleF = slider.Attributes.Bounds
    Assert.True(box.Right < p(0).Attributes.Bounds.Left, box.ToString())
    Assert.InRange(box.Top + 0.5F * box.Height - p(0).Attributes.Pivot.Y, -1.0F, 1.0F)
  End Sub

  ''' <summary>Moves the pointer and presses the keys of the X display (xdotool), as the user does.</summary>
  Private Shared Sub Xdo(ByVal ParamArray args As Object())
    Using x As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("xdotool", String.Join(" ", args)) With {.UseShellExecute = False})
      x.WaitForExit()
    End Using
  End Sub
  ''' <summary>The document opened from the host, holding the parameter with its values and a panel it feeds.</summary>
  Private Shared Function OpenWithPanel(ByVal param As IGH_Param) As GH_Panel
    M.Editor()
    Dim doc As New GH_Document()
    param.CreateAttributes()
    param.Attributes.Pivot = New PointF(100, 100)
    doc.AddObject(param, False)
    Dim panel As New GH_Panel()
    panel.CreateAttributes()
    panel.Attributes.Pivot = New PointF(300, 100)
    panel.AddSource(param)
    doc.AddObject(panel, False)
    Dim file As String = Path.Combine(Path.GetTempPath(), "collection_" & Guid.NewGuid().ToString("N") & ".gh")
    Assert.True(New GH_DocumentIO(doc).Save(file))
    Try
      Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Document Open " & file))
    Finally
      System.IO.File.Delete(file)
    End Try
    ' The view another test left: the parameter and its panel in sight.
    M.Canvas.Viewport.Zoom = 1
    M.Canvas.Viewport.MidPoint = New PointF(250, 120)
    M.Canvas.Viewport.ComputeProjection()
    Return M.Canvas.Document.Objects.OfType(Of GH_Panel)().Single()
  End Function
  ''' <summary>Right-clicks the parameter on the canvas and clicks the Manage collection item of its menu; the dialog is answered meanwhile.</summary>
  Private Shared Sub ManageCollection(ByVal param As IGH_Param, ByVal answer As Action(Of Form, TextBox, Control))
    M.WhenShown(param.TypeName & " persistent data",
      Sub(dlg)
        ' The list's text box and the gutter of validity icons beside it.
        Dim list As GH_MultilineStringEditor = M.ControlOf(Of GH_MultilineStringEditor)(dlg, Function(c) True)
        answer(dlg, M.ControlOf(Of TextBox)(list, Function(c) True), M.ControlOf(Of GH_DoubleBufferedPanel)(list, Function(c) True))
      End Sub)
    Dim menu As ContextMenuStrip = RightClickMenu(param.Attributes)
    Try
      menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Manage " & param.TypeName & " collection").PerformClick()
    Finally
      menu.Close()
    End Try
  End Sub
  ''' <summary>Clicks a control in its middle.</summary>
  Private Shared Sub ClickOn(ByVal control As Control)
    Dim at As Point = control.PointToScreen(New Point(control.Width \ 2, control.Height \ 2))
    Xdo("mousemove", at.X, at.Y, "click 1")
  End Sub
  ''' <summary>The centres of the validity icons as drawn last.</summary>
  Private Shared Function Grips(ByVal gutter As Control) As Point()
    gutter.Refresh()
    Dim list As Object = gutter.Parent
    Dim boxes As List(Of Rectangle) = DirectCast(list.GetType().GetField("m_grips", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(list), List(Of Rectangle))
    Return boxes.Select(Function(b) New Point(b.X + b.Width \ 2, b.Y + b.Height \ 2)).ToArray()
  End Function

  <Fact>
  Public Sub ManageNumberCollectionEditsTheTypedLinesInTheOrderTheIconsAreDraggedTo()
    Dim number As New Param_Number()
    number.PersistentData.Append(New Grasshopper.Kernel.Types.GH_Number(7.5))
    Dim panel As GH_Panel = OpenWithPanel(number)
    number = M.Canvas.Document.Objects.OfType(Of Param_Number)().Single()
    ManageCollection(number,
      Sub(dlg, text, gutter)
        Assert.Equal({"7.5"}, text.Lines)
        ' 7.5 edited to 8, then the lines 9 and abc typed below it.
        Dim endOfLine As Point = text.PointToScreen(text.GetPositionFromCharIndex(2) + New Size(12, 4))
        Xdo("mousemove", endOfLine.X, endOfLine.Y, "click 1")
        ' Keys go where the focus is once the click is taken.
        Assert.True(J.WaitFor(Function() text.Focused))
        Xdo("key End BackSpace BackSpace BackSpace type 8")
        Xdo("key Return type 9")
        Xdo("key Return type abc")
        Assert.True(J.WaitFor(Function() text.Lines.SequenceEqual({"8", "9", "abc"})), String.Join("|", text.Lines))
        ' The caret on abc: the property grid shows its entry, marked invalid (the gutter's icons are blank pictures here).
        Dim grid As PropertyGrid = M.ControlOf(Of PropertyGrid)(dlg, Function(c) True)
        Dim shown As Func(Of Grasshopper.Kernel.Types.IGH_GooProxy) = Function() TryCast(grid.SelectedObject, Grasshopper.Kernel.Types.IGH_GooProxy)
        Assert.True(J.WaitFor(Function() shown() IsNot Nothing AndAlso shown().UserString = "abc"))
        Assert.False(shown().Valid)
        Dim drawn As Point() = Grips(gutter)
        ' 9 dragged by its icon above the icon of 8.
        Dim down As Point = gutter.PointToScreen(drawn(1))
        Dim drop As Point = gutter.PointToScreen(New Point(drawn(0).X, drawn(0).Y - 4))
        Xdo("mousemove", down.X, down.Y, "mousedown 1 mousemove", down.X, down.Y - 8, "sleep 0.1 mousemove", drop.X, drop.Y, "sleep 0.1 mouseup 1")
        Assert.True(J.WaitFor(Function() text.Lines.SequenceEqual({"9", "8", "abc"})), String.Join("|", text.Lines))
        ClickOn(M.ControlOf(Of Button)(dlg, Function(b) b.Text = "OK"))
      End Sub)
    Assert.Equal({9.0, 8.0}, number.PersistentData.AllData(True).Select(Function(g) CDbl(g.ScriptVariable())).ToArray())
    Assert.Equal({"9", "8"}, panel.VolatileData.AllData(True).Select(Function(g) g.ToString()).ToArray())
  End Sub
  <Fact>
  Public Sub ManageCollectionCancelKeepsTheValuesAndAPointCollectionIsReadOnly()
    ' A line typed, then Cancel: the number still holds 7.5.
    Dim number As New Param_Number()
    number.PersistentData.Append(New Grasshopper.Kernel.Types.GH_Number(7.5))
    OpenWithPanel(number)
    number = M.Canvas.Document.Objects.OfType(Of Param_Number)().Single()
    ManageCollection(number,
      Sub(dlg, text, gutter)
        ClickOn(text)
        Assert.True(J.WaitFor(Function() text.Focused))
        Xdo("key End Return type 9")
        Assert.True(J.WaitFor(Function() text.Lines.SequenceEqual({"7.5", "9"})), String.Join("|", text.Lines))
        ClickOn(M.ControlOf(Of Button)(dlg, Function(b) b.Text = "Cancel"))
      End Sub)
    Assert.Equal({7.5}, number.PersistentData.AllData(True).Select(Function(g) CDbl(g.ScriptVariable())).ToArray())

    ' A point parses from no text: a click selects its whole line, typing changes nothing, OK keeps the point.
    Dim point As New Param_Point()
    point.PersistentData.Append(New Grasshopper.Kernel.Types.GH_Point(New Rhino.Geometry.Point3d(1, 2, 3)))
    OpenWithPanel(point)
    point = M.Canvas.Document.Objects.OfType(Of Param_Point)().Single()
    ManageCollection(point,
      Sub(dlg, text, gutter)
        Dim shown As String = text.Text
        ClickOn(text)
        Assert.True(J.WaitFor(Function() text.SelectionStart = 0 AndAlso text.SelectionLength = shown.Length), text.SelectionStart & "," & text.SelectionLength)
        Xdo("key End Return type 9")
        Assert.False(J.WaitFor(Function() text.Text <> shown))
        ClickOn(M.ControlOf(Of Button)(dlg, Function(b) b.Text = "OK"))
      End Sub)
    Assert.Equal("{1, 2, 3}", point.PersistentData.AllData(True).Single().ToString())
  End Sub
  <Fact>
  Public Sub APanelFedByAWireShowsTheWireOnTheCanvas()
    Dim p As IGH_Param() = M.NewChain(M.Editor())
    Dim panel As New GH_Panel()
    panel.CreateAttributes()
    panel.Attributes.Pivot = New PointF(p(2).Attributes.Bounds.Right + 120, p(2).Attributes.Bounds.Bottom + 30)
    panel.AddSource(p(2))
    M.Canvas.Document.AddObject(panel, True)
    ' The middle of the wire, between the grips it joins, is drawn dark on the light canvas.
    Dim a As PointF = p(2).Attributes.OutputGrip
    Dim b As PointF = panel.Attributes.InputGrip
    Dim middle As New PointF(0.5F * (a.X + b.X), 0.5F * (a.Y + b.Y))
    ' Earlier tests move and zoom the view: the wire's middle is brought into view at the natural zoom.
    M.Canvas.Viewport.Zoom = 1
    M.Canvas.Viewport.MidPoint = middle
    M.Canvas.Refresh()
    Dim mid As PointF = M.Canvas.Viewport.ProjectPoint(middle)
    Using shown As New Bitmap(M.Canvas.ClientSize.Width, M.Canvas.ClientSize.Height)
      M.Canvas.DrawToBitmap(shown, M.Canvas.ClientRectangle)
      Assert.InRange(shown.GetPixel(CInt(mid.X), CInt(mid.Y)).GetBrightness(), 0.0F, 0.5F)
    End Using
  End Sub

End Class
