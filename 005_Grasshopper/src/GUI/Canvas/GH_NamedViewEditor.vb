' Edits a named view in place: LoadNamedView stores the view and fills the name, anchor and zoom
' controls, and each control's handler then writes its value straight back into that same object.
' Zoom and anchor edits raise NamedViewChanged so listeners can react, but name edits update the
' view without raising it. The anchor text is parsed only on Enter or focus loss, and bad input
' turns the box red and leaves the view's point unchanged.
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI.Canvas
''' <summary>
''' Provides a window to edit an individual named view.
''' </summary>
Public Class GH_NamedViewEditor

  ''' <summary>
  ''' Stays Nothing until LoadNamedView runs; the edit handlers check for this, so control events
  ''' fired before a view is loaded are ignored.
  ''' </summary>
  Private m_view As GH_NamedView

  Public Event NamedViewChanged(ByVal sender As GH_NamedViewEditor, ByVal nView As GH_NamedView)
  Public Sub OnNamedViewChanged()
    RaiseEvent NamedViewChanged(Me, m_view)
  End Sub

  Private Sub GH_NamedViewEditor_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    txtName.Select()
    txtName.SelectAll()
  End Sub
  Private Sub GH_NamedViewEditor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
    If e.KeyCode = Keys.Escape Then Me.DialogResult = Windows.Forms.DialogResult.Cancel
  End Sub

  Public Sub LoadNamedView(ByVal view As GH_NamedView)
    m_view = view
    txtName.Text = view.Name
    txtAnchor.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.0}, {1:0.0}", view.Point.X, view.Point.Y)

    ' Turns the zoom factor into a percentage rounded to two places, then clamps it to 5–1000; for
    ' example 0.347 becomes 35, while 12.0 becomes 1200 and is clamped to 1000.
    Dim zoom As Double = Math.Round(CDbl(view.Zoom), 2) * 100.0
    zoom = Math.Min(zoom, 1000)
    zoom = Math.Max(zoom, 5)

    numZoom.Value = CDec(zoom)
  End Sub

  Private Sub numZoom_ValueChanged(ByVal sender As Object, ByVal e As GH_DigitScrollerEventArgs) Handles numZoom.ValueChanged
    If (m_view IsNot Nothing) Then
      ' Converts the percentage back to a factor, so 35 becomes 0.35.
      m_view.Zoom = 0.01F * CSng(e.Value)
      OnNamedViewChanged()
    End If
  End Sub

  Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtName.TextChanged
    If (m_view IsNot Nothing) Then
      m_view.Name = txtName.Text
      ' An emptied box stores "unnamed" in the view while the text box itself stays blank.
      If (m_view.Name.Length = 0) Then m_view.Name = "unnamed"
    End If
  End Sub
  Private Sub txtName_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtName.KeyDown
    Select Case e.KeyCode
      Case Keys.Enter
        Me.btnOK.Select()
        Me.btnOK.PerformClick()
        e.Handled = True
      Case Keys.Cancel, Keys.Escape
        Me.btnCancel.Select()
        Me.btnCancel.PerformClick()
        e.Handled = True
    End Select
  End Sub

  Private Sub txtAnchor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtAnchor.KeyDown
    Select Case e.KeyCode
      Case Keys.Enter
        Call ParseNewAnchor()
    End Select
  End Sub
  Private Sub txtAnchor_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtAnchor.LostFocus
    Call ParseNewAnchor()
  End Sub
  Private Sub ParseNewAnchor()
    If (m_view Is Nothing) OrElse (txtAnchor.Text.Length = 0) Then Exit Sub
    ' Empty entries are dropped, so "5," yields one part and is rejected, while "12.5, 3" gives
    ' two parts and the leading space is accepted by the Float style.
    Dim split() As String = txtAnchor.Text.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

    If (split.Length = 2) Then
      Dim x As Single = 0.0F
      Dim y As Single = 0.0F
      If Not Single.TryParse(split(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, x) Then
        txtAnchor.BackColor = Drawing.Color.Red
        Exit Sub
      End If

      If Not Single.TryParse(split(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, y) Then
        txtAnchor.BackColor = Drawing.Color.Red
        Exit Sub
      End If

      m_view.Point = New Drawing.PointF(x, y)
      ' Rewrites the text with one decimal, so "3.14159,2" shows as "3.1, 2.0" even though the
      ' point keeps full precision.
      txtAnchor.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.0}, {1:0.0}",
                                     x, y)
    Else
      txtAnchor.BackColor = Drawing.Color.Red
      Exit Sub
    End If

    ' Reached only after a successful parse, so this clears any red left by earlier bad input.
    txtAnchor.BackColor = Drawing.SystemColors.Window
    Call OnNamedViewChanged()
  End Sub
End Class
End Namespace
