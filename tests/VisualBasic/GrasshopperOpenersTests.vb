Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI

''' <summary>
''' The editor's windows that open from another window of the program (part 005): each is opened
''' by the click that opens it, and answered from a timer, as a user would answer it.
''' </summary>
Public Class GrasshopperOpenersTests

  Private Shared Function Editor() As GH_DocumentEditor
    ' The editor is shown through the plug-in's command registry, and the shared editor instance
    ' is returned.
    Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Window Show"))
    Return Grasshopper.Instances.DocumentEditor
  End Function

  ''' <summary>
  ''' Items are matched by name at any depth of the editor's single menu strip. DoEvents then
  ''' processes the messages the click queued before returning.
  ''' </summary>
  Private Shared Sub Click(ByVal editor As GH_DocumentEditor, ByVal name As String)
    Dim menu As MenuStrip = editor.Controls.OfType(Of MenuStrip)().Single()
    Dim item As ToolStripItem = MenuItems(menu.Items).Single(Function(i) i.Name = name)
    item.PerformClick()
    Application.DoEvents()
  End Sub
  ''' <summary>
  ''' Depth-first: each item is listed before the items of its drop-down, and only drop-down items
  ''' are searched further.
  ''' </summary>
  Private Shared Function MenuItems(ByVal items As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
    Dim all As New List(Of ToolStripItem)
    For Each item As ToolStripItem In items
      all.Add(item)
      If TypeOf item Is ToolStripDropDownItem Then all.AddRange(MenuItems(DirectCast(item, ToolStripDropDownItem).DropDownItems))
    Next
    Return all
  End Function

  ''' <summary>When a window of that type shows, answer it.</summary>
  Private Shared Sub WhenShown(Of T As Form)(ByVal answer As Action(Of T))
    ' A Windows Forms timer ticks through the message loop, so it also fires while another
    ' window's loop is running. Invisible forms are skipped, and the timer is stopped and disposed
    ' before answering, so each call answers exactly one window.
    Dim timer As New Timer With {.Interval = 50}
    AddHandler timer.Tick,
      Sub()
        Dim form As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
        If form Is Nothing Then Return
        timer.Stop()
        timer.Dispose()
        answer(form)
      End Sub
    timer.Start()
  End Sub

  <Fact>
  Public Sub ExportQuickImageOpensTheEditorOnAnImageOfTheCanvas()
    ' A new document is opened first so there is a canvas to capture. The captured image must be
    ' the canvas's size.
    Dim ed As GH_DocumentEditor = Editor()
    Click(ed, "mnuNewDocument")
    Dim canvasSize As Size = Grasshopper.Instances.ActiveCanvas.Size
    Dim shown As Size = Size.Empty
    WhenShown(Of GH_QuickImageEditor)(
      Sub(dlg)
        shown = dlg.CanvasImage.Size
        ' Cancel closes the quick image editor without exporting anything.
        dlg.DialogResult = DialogResult.Cancel
      End Sub)
    Click(ed, "mnuExportQuick")
    Assert.Equal(canvasSize, shown)
  End Sub

  <Fact>
  Public Sub ClickOnALibraryOfTheAboutBannerShowsItsInformation()
    Dim ed As GH_DocumentEditor = Editor()
    Dim listed As String = Nothing
    Dim shown As String = Nothing
    WhenShown(Of GH_Banner)(
      Sub(banner)
        listed = banner.Libraries(0).Name
        ' This answerer is started inside the banner's callback, before the click that opens the
        ' information dialog, so its timer is already running when that dialog shows.
        WhenShown(Of GH_AssemblyInfoDialog)(
          Sub(info)
            shown = info.Controls.Find("lblName", True).Single().Text
            info.Close()
          End Sub)
        ' A click on the first library line.
        GetType(GH_Banner).GetMethod("OnMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(banner, {New MouseEventArgs(MouseButtons.Left, 1, 30, 85, 0)})
        ' The banner is closed only after the click call returns, by which point the information
        ' dialog has already been answered.
        banner.Close()
      End Sub)
    Click(ed, "mnuAbout")
    Assert.NotNull(listed)
    ' The name shown in the information dialog must be the name of the library listed first on the
    ' banner.
    Assert.Equal(listed, shown)
  End Sub

End Class
