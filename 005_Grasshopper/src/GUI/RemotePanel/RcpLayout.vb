Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' Layout of the remote control panel of one document.
  ''' </summary>
  Public Class RcpLayout
    Private ReadOnly m_document As Kernel.GH_Document

    Public Sub New(ByVal document As Kernel.GH_Document)
      m_document = document
    End Sub

    Public ReadOnly Property Document As Kernel.GH_Document
      Get
        Return m_document
      End Get
    End Property

    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return True
    End Function
  End Class
End Namespace
