Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' Layout of the remote control panel of one document: its groups, in the order they were added.
  ''' </summary>
  Public Class RcpLayout
    Inherits List(Of RcpGroup)

    Private ReadOnly m_document As Kernel.GH_Document

    Public Event LayoutChanged(sender As Object, e As RcpLayoutEventArgs)

    Public Sub New(ByVal document As Kernel.GH_Document)
      m_document = document
    End Sub

    Public ReadOnly Property Document As Kernel.GH_Document
      Get
        Return m_document
      End Get
    End Property

    ''' <summary>
    ''' Tells the panels that show this layout that it changed.
    ''' </summary>
    Public Sub OnLayoutChanged(Optional kind As RcpLayoutKind = RcpLayoutKind.Generic)
      RaiseEvent LayoutChanged(Me, New RcpLayoutEventArgs(Me, kind))
    End Sub

    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return True
    End Function
  End Class
End Namespace
