Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  ''' <summary>The documents before and after a change of the document shown on a canvas.</summary>
  Public Class GH_CanvasDocumentChangedEventArgs
    Inherits EventArgs

    Private ReadOnly m_old As GH_Document
    Private ReadOnly m_new As GH_Document

    Public Sub New(ByVal oldDocument As GH_Document, ByVal newDocument As GH_Document)
      m_old = oldDocument
      m_new = newDocument
    End Sub

    Public ReadOnly Property OldDocument As GH_Document
      Get
        Return m_old
      End Get
    End Property
    Public ReadOnly Property NewDocument As GH_Document
      Get
        Return m_new
      End Get
    End Property
  End Class
End Namespace
