' Carries the GH_Document that a ping concerns; the default constructor leaves Document as Nothing
' until the sender or a handler sets it.
Imports System.Drawing
Imports GH_IO.Serialization

Imports Rhino.Geometry

Namespace Grasshopper.Kernel

#Region "Event Arguments"

  Public Class GH_PingDocumentEventArgs

    Inherits EventArgs

#Region "Members"

    Protected m_document As GH_Document

#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

#End Region

#Region "Properties"

    Public Property Document As GH_Document
      Get
        Return m_document
      End Get
      Set(ByVal value As GH_Document)
        m_document = value
      End Set
    End Property

#End Region

  End Class

#End Region

End Namespace
