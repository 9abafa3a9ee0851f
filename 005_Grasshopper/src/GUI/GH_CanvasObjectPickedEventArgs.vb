' Carries the canvas, the document and the picked object's data to handlers of an object-picked
' event. The constructor rejects Nothing for all three, and the properties are read-only, so a
' handler can rely on each value being set.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
  Public Class GH_CanvasObjectPickedEventArgs
    Inherits EventArgs

    Private m_canvas As GH_Canvas
    Private m_document As GH_Document
    Private m_object As GH_RelevantObjectData

    ''' <summary>
    ''' The arguments are checked in the order sender, document, object, so the exception names the
    ''' first one that is missing.
    ''' </summary>
    Public Sub New(ByVal sender As GH_Canvas, ByVal document As GH_Document, ByVal [object] As GH_RelevantObjectData)
      If sender Is Nothing Then Throw New ArgumentNullException("sender")
      If document Is Nothing Then Throw New ArgumentNullException("document")
      If [object] Is Nothing Then Throw New ArgumentNullException("object")

      Me.m_canvas = sender
      Me.m_document = document
      Me.m_object = [object]
    End Sub

    Public ReadOnly Property Canvas() As GH_Canvas
      Get
        Return Me.m_canvas
      End Get
    End Property
    Public ReadOnly Property Document() As GH_Document
      Get
        Return Me.m_document
      End Get
    End Property
    Public ReadOnly Property [Object]() As GH_RelevantObjectData
      Get
        Return Me.m_object
      End Get
    End Property
  End Class
End Namespace
