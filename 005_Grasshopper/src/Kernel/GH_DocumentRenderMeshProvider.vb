Imports Rhino.Render.CustomRenderMeshes

Namespace Grasshopper.Kernel
  Partial Public Class GH_DocumentRenderMeshProvider
    Implements IDisposable

    Private Shared ReadOnly m_documents As New List(Of GH_Document)
    Private ReadOnly m_document As GH_Document
    Private m_enabled As Boolean

    Public Sub New(ByVal document As GH_Document)
      m_document = document
    End Sub

    ''' <summary>
    ''' The documents whose custom preview components take part in the render, in the order they
    ''' were enabled.
    ''' </summary>
    Friend Shared ReadOnly Property RenderMeshDocuments As List(Of GH_Document)
      Get
        SyncLock m_documents
          Return New List(Of GH_Document)(m_documents)
        End SyncLock
      End Get
    End Property

    ''' <summary>
    ''' An enabled provider registers its document for the render; disabling removes it again.
    ''' </summary>
    Public Property Enabled As Boolean
      Get
        Return m_enabled
      End Get
      Set(ByVal value As Boolean)
        If value = m_enabled Then Return
        m_enabled = value
        SyncLock m_documents
          If value Then
            m_documents.Add(m_document)
          Else
            m_documents.Remove(m_document)
          End If
        End SyncLock
      End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
      Enabled = False
    End Sub
  End Class
End Namespace
