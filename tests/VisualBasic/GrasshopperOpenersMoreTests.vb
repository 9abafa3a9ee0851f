Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Special
Imports M = Tests.GrasshopperEditorMenuTests

''' <summary>
''' More of the editor's windows and controls (part 005), each opened by the place of the program
''' that opens it: a double-click on the canvas, the component server's loading strip.
''' </summary>
Public Class GrasshopperOpenersMoreTests

  ''' <summary>
  ''' A double-click on the centre of a right-aligned panel opens its editor. The editor is checked
  ''' for showing the current text and alignment, and OK must store the new text without changing
  ''' the alignment.
  ''' </summary>
  <Fact>
  Public Sub DoubleClickOnAPanelOpensThePanelEditorAndOkWritesTheText()
    Dim ed As GH_DocumentEditor = M.Editor()
    M.Click(ed, "mnuNewDocument")
    Dim panel As New GH_Panel() With {.UserText = "before"}
    panel.Properties.Alignment = GH_Panel.Alignment.Right
    panel.CreateAttributes()
    panel.Attributes.Pivot = New PointF(100, 100)
    M.Canvas.Document.AddObject(panel, False)
    ' The layout is expired and performed again so Bounds reflect the new pivot before they are
    ' used to aim the click.
    panel.Attributes.ExpireLayout()
    panel.Attributes.PerformLayout()

    ' These are filled in by the callback that answers the dialog, and are checked only after the
    ' double-click call has returned.
    Dim shown As String = Nothing
    Dim aligned As HorizontalAlignment = HorizontalAlignment.Left
    M.WhenShown("Panel Properties",
      Sub(dlg)
        Dim box As TextBox = M.ControlOf(Of TextBox)(dlg, Function(t) t.Name = "ContentBox")
        shown = box.Text
        aligned = box.TextAlign
        box.Text = "after"
        M.ControlOf(Of Button)(dlg, Function(b) b.Name = "btnOK").PerformClick()
      End Sub)
    Dim bounds As RectangleF = panel.Attributes.Bounds
    ' Bounds are in canvas coordinates, and ProjectPoint turns their centre into control pixels,
    ' which is what the mouse event arguments expect.
    Dim at As PointF = M.Canvas.Viewport.ProjectPoint(New PointF(bounds.X + 0.5F * bounds.Width, bounds.Y + 0.5F * bounds.Height))
    Dim args As New MouseEventArgs(MouseButtons.Left, 2, CInt(at.X), CInt(at.Y), 0)
    ' OnMouseDoubleClick is protected on Control, so it is called through reflection with the
    ' built event arguments and a click count of 2.
    GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(M.Canvas, {args})

    Assert.Equal("before", shown)
    ' The panel's right alignment is expected to reach the text box as HorizontalAlignment.Right.
    Assert.Equal(HorizontalAlignment.Right, aligned)
    Assert.Equal("after", panel.UserText)
    Assert.Equal(GH_Panel.Alignment.Right, panel.Properties.Alignment)
  End Sub

  <Fact>
  Public Sub LoadingStripOfTheComponentServerShowsEachStepOnItsProgressBar()
    Dim server As Grasshopper.Kernel.GH_ComponentServer = Grasshopper.Instances.ComponentServer
    Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    ' CreateLoadingUI and the _progress field are non-public, so both are reached by reflection.
    GetType(Grasshopper.Kernel.GH_ComponentServer).GetMethod("CreateLoadingUI", flags).Invoke(server, Nothing)
    Try
      Dim strip As GH_ParseAssemblyProgressDialog = DirectCast(GetType(Grasshopper.Kernel.GH_ComponentServer).GetField("_progress", flags).GetValue(server), GH_ParseAssemblyProgressDialog)
      strip.SetMaxSteps(4)
      strip.SetStep("Loading core assembly...")
      strip.SetStep("Loading User Object a.ghuser...")
      Dim bar As GH_ProgressBar = strip.Controls.OfType(Of GH_ProgressBar)().Single()
      Assert.Equal("Loading User Object a.ghuser...", bar.Message)
      ' Two steps out of the maximum of 4 give 2 / 4 = 0.5. The bar's message is the text of the
      ' latest step.
      Assert.Equal(0.5, bar.Progress)
    Finally
      ' The loading UI is destroyed in Finally, so a failed assert does not leave it open for
      ' later tests.
      server.DestroyLoadingUI()
    End Try
  End Sub

End Class
