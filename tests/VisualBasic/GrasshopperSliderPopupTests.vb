Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special

''' <summary>
''' The number slider's settings popup (part 005), opened by double-clicking the slider on the
''' canvas of the editor that the host command opens. The popup is answered from a timer.
''' </summary>
Public Class GrasshopperSliderPopupTests

  ''' <summary>
  ''' Searches depth-first through the nested Controls collections, testing each child before its
  ''' own children, and returns the first control that is of type T and has the given name. The
  ''' parent itself is never tested, and Nothing comes back when no descendant matches.
  ''' </summary>
  Private Shared Function ControlOf(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
    For Each child As Control In parent.Controls
      If TypeOf child Is T AndAlso child.Name = name Then Return DirectCast(child, T)
      Dim inner As T = ControlOf(Of T)(child, name)
      If inner IsNot Nothing Then Return inner
    Next
    Return Nothing
  End Function

  <Fact>
  Public Sub DoubleClickOnASliderOpensItsPopupAndOkWritesTheName()
    ' The editor opens through the host's command line, and the command must report success before
    ' the canvas is used.
    Assert.True(GrasshopperPluginTests.Registry.RunLine("-Grasshopper Window Show"))
    Dim menu As MenuStrip = Grasshopper.Instances.DocumentEditor.Controls.OfType(Of MenuStrip)().Single()
    Dim items As ToolStripItem() = menu.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripItem)()).ToArray()
    ' A fresh document is made from the editor's own menu item so that the active canvas has a
    ' document to add the slider to.
    items.Single(Function(i) i.Name = "mnuNewDocument").PerformClick()
    Dim canvas As GH_Canvas = Grasshopper.Instances.ActiveCanvas
    Dim slider As New GH_NumberSlider() With {.NickName = "len"}
    ' Attributes must exist before the pivot can be set, and the layout must run so that Bounds
    ' holds the slider's real rectangle for the click point.
    slider.CreateAttributes()
    slider.Attributes.Pivot = New PointF(100, 100)
    canvas.Document.AddObject(slider, False)
    slider.Attributes.ExpireLayout()
    slider.Attributes.PerformLayout()

    Dim popup As Form = Nothing
    ' A WinForms timer ticks on the UI message loop, so it can act while the double-click handler
    ' below is still busy showing the popup.
    Dim timer As New Timer With {.Interval = 50}
    AddHandler timer.Tick,
      Sub()
        ' The popup is recognised by its visible title, which carries the slider's nickname, and
        ' it is kept in the outer variable for the assert after the click.
        popup = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = "Slider: len")
        If popup Is Nothing Then Return
        ' The timer stops before the popup is answered, so a later tick cannot find the form again
        ' and click it twice.
        timer.Stop()
        ControlOf(Of TextBox)(popup, "txtName").Text = "width"
        ControlOf(Of Button)(popup, "btnOK").PerformClick()
      End Sub
    timer.Start()

    Dim bounds As RectangleF = slider.Attributes.Bounds
    ' The click lands 20 units in from the right edge and 10 down from the top of the slider's
    ' canvas rectangle, and the viewport turns that canvas point into control pixels.
    Dim at As PointF = canvas.Viewport.ProjectPoint(New PointF(bounds.Right - 20, bounds.Top + 10))
    Dim args As New MouseEventArgs(MouseButtons.Left, 2, CInt(at.X), CInt(at.Y), 0)
    ' OnMouseDoubleClick is protected on Control, so reflection is used to raise the double-click
    ' on the canvas as a real click would.
    GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(canvas, {args})
    timer.Dispose()

    Assert.NotNull(popup)
    ' OK copies the typed txtName text into the slider's NickName.
    Assert.Equal("width", slider.NickName)
  End Sub

End Class
