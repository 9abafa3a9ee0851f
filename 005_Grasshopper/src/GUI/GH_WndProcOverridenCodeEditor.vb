' A code editor in which Ctrl plus the mouse wheel changes the font size by one point per wheel
' event, with 8 points as the lower limit. Without Ctrl, the wheel falls through to the base
' editor's scrolling.
Imports QWhale.Editor

Namespace Grasshopper.GUI
  Friend Class GH_WndProcOverridenCodeEditor
    Inherits SyntaxEdit

    Public Sub New()
    End Sub

    Public Sub New(container As System.ComponentModel.IContainer)
      MyBase.New(container)
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
      If (Control.ModifierKeys = Keys.Control) Then
        If (e.Delta = 0) Then
          Return
        End If
        Dim f As System.Drawing.Font = Me.Font
        Dim s As Single = f.SizeInPoints
        If (e.Delta > 0) Then
          s += 1
        Else
          s -= 1
        End If
        ' Example: at 8 pt, one step down gives 7, which is below the floor, so the method returns
        ' and the font stays at 8.
        If (s < 8.0F) Then
          Return
        End If
        f = Kernel.GH_FontServer.NewFont(f, s)
        Scrolling.BeginUpdate()
        Me.Font = f
        Scrolling.EndUpdate()
      Else
        MyBase.OnMouseWheel(e)
      End If
    End Sub
  End Class
End Namespace
