' Centres a window on a point: the cursor, the document editor, a parent window, or the working
' area of the screen under the cursor. GH_EtoUtil does this for Eto windows and GH_WindowsFormUtil
' for WinForms forms, and the Eto overloads in GH_WindowsFormUtil just forward to the module. Each
' public method picks a centre point and passes it to a private CenterForm, which subtracts half
' the window size and can clamp the result into the working area.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq

Namespace Grasshopper.GUI

  Public Module GH_EtoUtil

#Region "Eto Forms"

    ''' <summary>
    ''' An Eto window that is not yet loaded gets this call re-queued on LoadComplete with the same
    ''' arguments, so placement uses the loaded size.
    ''' </summary>
    Private Sub CenterForm(F As Eto.Forms.Window, cx As Integer, cy As Integer, limitToScreen As Boolean)

      If Not F.Loaded Then
        AddHandler F.LoadComplete, Sub(sender As Object, e As EventArgs) CenterForm(F, cx, cy, limitToScreen)
        Return
      End If

      ' Convert.ToInt32 rounds halves to even: a width of 301 gives 150; with cx=500 and width
      ' 300, x=350.
      Dim mx = Convert.ToInt32(0.5 * F.Width)
      Dim my = Convert.ToInt32(0.5 * F.Height)
      Dim x = cx - mx
      Dim y = cy - my

      ' Max runs before Min, so a window larger than the area ends up past its left or top edge;
      ' with area 0..1920, width 400 and x=1700, x becomes 1520.
      If limitToScreen Then

        ' The working area comes from the screen under the mouse, not the one containing the
        ' centre point.
        Dim wa = Eto.Forms.Screen.FromPoint(Eto.Forms.Mouse.Position).WorkingArea
        Dim r = Eto.Drawing.Rectangle.Round(wa)
        x = Math.Max(x, r.Left)
        y = Math.Max(y, r.Top)
        x = Math.Min(x, r.Right - F.Width)
        y = Math.Min(y, r.Bottom - F.Height)

      End If

      F.Location = New Eto.Drawing.Point(x, y)

    End Sub

    ''' <summary>
    ''' Eto's mouse position is floating point; CType rounds it to the nearest integer.
    ''' </summary>
    Public Sub CenterFormOnCursor(F As Eto.Forms.Window, limitToScreen As Boolean)

      Dim cx = CType(Eto.Forms.Mouse.Position.X, Int32)
      Dim cy = CType(Eto.Forms.Mouse.Position.Y, Int32)
      CenterForm(F, cx, cy, limitToScreen)

    End Sub

    Public Sub CenterFormOnEditor(F As Eto.Forms.Window, limitToScreen As Boolean)

      CenterFormOnWindow(F, Instances.DocumentEditor.ToEtoWindow, limitToScreen)

    End Sub

    ''' <summary>
    ''' A missing or hidden parent falls back to centring on the screen.
    ''' </summary>
    Public Sub CenterFormOnWindow(F As Eto.Forms.Window, parentWindow As Eto.Forms.Window, limitToScreen As Boolean)

      If parentWindow Is Nothing Then
        CenterFormOnScreen(F, limitToScreen)
        Return
      End If
      If Not parentWindow.Visible Then
        CenterFormOnScreen(F, limitToScreen)
        Return
      End If

      ' Centre is the parent's location plus half its size: X=100, width 800 gives 500.
      Dim cx = Convert.ToInt32(parentWindow.Location.X + 0.5 * parentWindow.Width)
      Dim cy = Convert.ToInt32(parentWindow.Location.Y + 0.5 * parentWindow.Height)
      CenterForm(F, cx, cy, limitToScreen)
    End Sub

    Public Sub CenterFormOnScreen(F As Eto.Forms.Window, limitToScreen As Boolean)

      ' Midpoint of the working area: Left 0 and Right 1920 give cx=960.
      Dim ca = Eto.Forms.Screen.FromPoint(Eto.Forms.Mouse.Position).WorkingArea
      Dim cx = Convert.ToInt32(0.5 * (ca.Left + ca.Right))
      Dim cy = Convert.ToInt32(0.5 * (ca.Top + ca.Bottom))
      CenterForm(F, cx, cy, limitToScreen)

    End Sub

#End Region

  End Module

  Public NotInheritable Class GH_WindowsFormUtil

#Region "Eto Forms"

    Public Shared Sub CenterFormOnCursor(F As Eto.Forms.Window, limitToScreen As Boolean)
      GH_EtoUtil.CenterFormOnCursor(F, limitToScreen)
    End Sub

    Public Shared Sub CenterFormOnEditor(F As Eto.Forms.Window, limitToScreen As Boolean)
      GH_EtoUtil.CenterFormOnEditor(F, limitToScreen)
    End Sub

    Public Shared Sub CenterFormOnWindow(F As Eto.Forms.Window, parentWindow As Eto.Forms.Window, limitToScreen As Boolean)
      GH_EtoUtil.CenterFormOnWindow(F, parentWindow, limitToScreen)
    End Sub

    Public Shared Sub CenterFormOnScreen(F As Eto.Forms.Window, limitToScreen As Boolean)
      GH_EtoUtil.CenterFormOnScreen(F, limitToScreen)
    End Sub

#End Region

    Private Sub New()

    End Sub

#Region "Forms"

    ''' <summary>
    ''' Same arithmetic as the Eto version, with no wait for loading, clamped to the screen under
    ''' Cursor.Position.
    ''' </summary>
    Private Shared Sub CenterForm(F As System.Windows.Forms.Form, cx As Integer, cy As Integer, limitToScreen As Boolean)

      Dim mx As Integer = Convert.ToInt32(0.5 * F.Width)
      Dim my As Integer = Convert.ToInt32(0.5 * F.Height)
      Dim x As Integer = cx - mx
      Dim y As Integer = cy - my

      If limitToScreen Then
        Dim wa As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
        x = Math.Max(x, wa.Left)
        y = Math.Max(y, wa.Top)
        x = Math.Min(x, wa.Right - F.Width)
        y = Math.Min(y, wa.Bottom - F.Height)
      End If

      F.Location = New Drawing.Point(x, y)

    End Sub

    Public Shared Sub CenterFormOnCursor(F As System.Windows.Forms.Form, limitToScreen As Boolean)

      Dim cx As Integer = Cursor.Position.X
      Dim cy As Integer = Cursor.Position.Y
      CenterForm(F, cx, cy, limitToScreen)

    End Sub

    Public Shared Sub CenterFormOnEditor(F As System.Windows.Forms.Form, limitToScreen As Boolean)

      CenterFormOnWindow(F, Instances.DocumentEditor, limitToScreen)

    End Sub

    Public Shared Sub CenterFormOnWindow(F As System.Windows.Forms.Form, parentWindow As System.Windows.Forms.Form, limitToScreen As Boolean)

      If parentWindow Is Nothing Then
        CenterFormOnScreen(F, limitToScreen)
        Return
      End If
      If Not parentWindow.Visible Then
        CenterFormOnScreen(F, limitToScreen)
        Return
      End If

      ' Left plus half the width, rounded half to even, gives the parent's horizontal centre.
      Dim cx As Integer = Convert.ToInt32(parentWindow.Left + 0.5 * parentWindow.Width)
      Dim cy As Integer = Convert.ToInt32(parentWindow.Top + 0.5 * parentWindow.Height)
      CenterForm(F, cx, cy, limitToScreen)

    End Sub

    Public Shared Sub CenterFormOnScreen(F As System.Windows.Forms.Form, limitToScreen As Boolean)

      Dim ca As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
      Dim cx As Integer = Convert.ToInt32(0.5 * (ca.Left + ca.Right))
      Dim cy As Integer = Convert.ToInt32(0.5 * (ca.Top + ca.Bottom))
      CenterForm(F, cx, cy, limitToScreen)

    End Sub

#End Region

  End Class

End Namespace
