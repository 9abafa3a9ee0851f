Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A component that holds a document of its own. The cluster is identified by the id of that
  ''' document and, when it was loaded from a file, by the file path.
  ''' </summary>
  Public Class GH_Cluster
    Inherits GH_Component

    Friend m_internalDocument As GH_Document
    Private m_documentId As Guid = Guid.Empty
    Private m_filePath As String = Nothing
    Private m_previewContent As Boolean = True

    Public Sub New()
      MyBase.New("Cluster", "Cluster", "Contains a cluster of objects", "Params", "Util")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{4C0A1A2B-6D3E-4F57-8B2E-1C9D5E7A3F60}")
      End Get
    End Property

    ''' <summary>The document inside the cluster, Nothing when none was set.</summary>
    Public ReadOnly Property InternalDocument As GH_Document
      Get
        Return m_internalDocument
      End Get
    End Property

    ''' <summary>Replaces the internal document; the cluster takes the document's id.</summary>
    Public Sub SetInternalDocument(ByVal document As GH_Document)
      m_internalDocument = document
      m_documentId = If(document Is Nothing, Guid.Empty, document.DocumentID)
    End Sub

    Public ReadOnly Property DocumentId As Guid
      Get
        Return m_documentId
      End Get
    End Property

    ''' <summary>The file the cluster was loaded from, Nothing when it is embedded.</summary>
    Public Property FilePath As String
      Get
        Return m_filePath
      End Get
      Set(ByVal value As String)
        m_filePath = value
      End Set
    End Property

    ''' <summary>Whether the geometry inside the cluster takes part in previews.</summary>
    Public Property PreviewContent As Boolean
      Get
        Return m_previewContent
      End Get
      Set(ByVal value As Boolean)
        m_previewContent = value
      End Set
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
    End Sub

    ''' <summary>Solves the internal document.</summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      If m_internalDocument Is Nothing Then Return
      m_internalDocument.NewSolution(False)
    End Sub
  End Class
End Namespace
