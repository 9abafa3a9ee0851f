Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Event data for a mouse button pressed over an object on a canvas.
  ''' </summary>
  Public Class GH_CanvasObjectMouseDownEventArgs
    Inherits GH_CanvasObjectPickedEventArgs

    Private ReadOnly m_mouse As MouseEventArgs

    Public Sub New(ByVal sender As GH_Canvas, ByVal document As GH_Document, ByVal [object] As GH_RelevantObjectData, ByVal mouse As MouseEventArgs)
      MyBase.New(sender, document, [object])
      m_mouse = mouse
    End Sub

    Public ReadOnly Property MouseEventArgs As MouseEventArgs
      Get
        Return m_mouse
      End Get
    End Property
  End Class
End Namespace
