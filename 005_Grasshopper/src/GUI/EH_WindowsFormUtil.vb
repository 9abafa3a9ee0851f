' Places a form so that its centre lies on a chosen point: the cursor, the active definition
' editor, or the middle of the working area of the screen under the cursor. When requested, the
' position is clamped to that screen's working area, which is always the screen under the cursor,
' even when centring on the editor.
Namespace Grasshopper.GUI
Public NotInheritable Class EH_WindowsFormUtil
  Private Sub New()
  End Sub

#Region "Centering windows"
  ''' <summary>
  ''' The Min bounds are applied after the Max bounds, so a form larger than the working area is
  ''' aligned to the right and bottom edges and overflows left and up. A 400 × 300 form centred on
  ''' (100,100) starts at (-100,-50) and is clamped to (0,0) in a working area whose top-left corner
  ''' is at the origin.
  ''' </summary>
  Private Shared Sub CenterForm(ByVal F As Form, ByVal cx As Integer, ByVal cy As Integer, ByVal bLimitToScreen As Boolean)
    Dim sx As Integer = System.Convert.ToInt32(0.5 * F.Width)
    Dim sy As Integer = System.Convert.ToInt32(0.5 * F.Height)

    Dim xl As Integer = cx - sx
    Dim yl As Integer = cy - sy
    If bLimitToScreen Then
      Dim screresize As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
      xl = Math.Max(xl, screresize.Left)
      yl = Math.Max(yl, screresize.Top)
      xl = Math.Min(xl, screresize.Right - F.Width)
      yl = Math.Min(yl, screresize.Bottom - F.Height)
    End If

    F.Location = New Point(xl, yl)
  End Sub
  Public Shared Sub CenterFormOnCursor(ByVal F As Form, ByVal bLimitToScreen As Boolean)
    Dim cx As Integer = Windows.Forms.Cursor.Position.X
    Dim cy As Integer = Windows.Forms.Cursor.Position.Y
    CenterForm(F, cx, cy, bLimitToScreen)
  End Sub
  Public Shared Sub CenterFormOnEditor(ByVal F As Form, ByVal bLimitToScreen As Boolean)
    ' Falls back to centring on the screen when there is no active editor or it is hidden.
    Dim EDT As EH_DefinitionEditor = Grasshopper.Plugin.EH_InstanceServer.ActiveWindow
    If EDT Is Nothing Then
      CenterFormOnScreen(F, bLimitToScreen)
    ElseIf EDT.Visible = False Then
      CenterFormOnScreen(F, bLimitToScreen)
    Else
      Dim cx As Integer = System.Convert.ToInt32(EDT.Left + 0.5 * EDT.Width)
      Dim cy As Integer = System.Convert.ToInt32(EDT.Top + 0.5 * EDT.Height)
      CenterForm(F, cx, cy, bLimitToScreen)
    End If
  End Sub
  Public Shared Sub CenterFormOnScreen(ByVal F As Form, ByVal bLimitToScreen As Boolean)
    Dim screresize As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
    Dim cx As Integer = System.Convert.ToInt32(0.5 * (screresize.Left + screresize.Right))
    Dim cy As Integer = System.Convert.ToInt32(0.5 * (screresize.Top + screresize.Bottom))
    CenterForm(F, cx, cy, bLimitToScreen)
  End Sub

#End Region

End Class
End Namespace
