' A panel that can take focus, paints double-buffered and redraws fully whenever it is resized.
Namespace Grasshopper.GUI
Public Class GH_DoubleBufferedPanel
  Inherits Panel

    Public Sub New()
        Me.SetStyle(ControlStyles.Selectable, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    End Sub
End Class
End Namespace
