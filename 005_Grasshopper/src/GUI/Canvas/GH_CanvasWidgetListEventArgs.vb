Imports Grasshopper.GUI.Widgets

Namespace Grasshopper.GUI.Canvas
''' <summary>
''' Event arguments class used when adding widgets to the canvas.
''' </summary>
Public Class GH_CanvasWidgetListEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' Filled through AddWidget; code in this assembly reads the collected list.
  ''' </summary>
  Friend m_widgets As New List(Of IGH_Widget)
  Friend Sub New()

  End Sub

  ''' <summary>
  ''' Adds a new widget to the canvas.
  ''' </summary>
  ''' <param name="widget">Widget to add.</param>
  Public Sub AddWidget(ByVal widget As IGH_Widget)

    If (widget IsNot Nothing) Then
      For Each w As IGH_Widget In m_widgets
        ' Names compare case-insensitively, so "Grid" and "GRID" clash. The first widget added
        ' keeps the slot and later ones are dropped silently, as are Nothing widgets.
        If (w.Name.Equals(widget.Name, StringComparison.OrdinalIgnoreCase)) Then
          Return
        End If
      Next

      m_widgets.Add(widget)
    End If
  End Sub

End Class
End Namespace
