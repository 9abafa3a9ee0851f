Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Document

    ''' <summary>
    ''' A component library named in a document archive ("GHALibraries"), so objects of a library
    ''' that is not loaded can still be listed with their origin.
    ''' </summary>
    Public Class PluginInfo
      Public ReadOnly Property Id As Guid
      Public ReadOnly Property Name As String
      Public ReadOnly Property Author As String
      Public ReadOnly Property Version As String

      ''' <summary>
      ''' A library nothing is known of.
      ''' </summary>
      Public Sub New()
      End Sub

      Public Sub New(ByVal name As String, ByVal author As String, ByVal version As String)
        Me.Name = name
        Me.Author = author
        Me.Version = version
      End Sub

      Public Sub New(ByVal assembly As GH_AssemblyInfo)
        Id = assembly.Id
        Name = assembly.Name
        Author = assembly.AuthorName
        Version = assembly.Version
      End Sub

      Public Sub New(ByVal reader As GH_IReader)
        Dim id As Guid
        If reader.TryGetGuid("Id", id) Then Me.Id = id
        Dim text As String = Nothing
        If reader.TryGetString("Name", text) Then Name = text
        text = Nothing
        If reader.TryGetString("Author", text) Then Author = text
        text = Nothing
        If reader.TryGetString("Version", text) Then Version = text
      End Sub

      Public Sub Write(ByVal writer As GH_IWriter)
        writer.SetGuid("Id", Id)
        If Name IsNot Nothing Then writer.SetString("Name", Name)
        If Author IsNot Nothing Then writer.SetString("Author", Author)
        If Version IsNot Nothing Then writer.SetString("Version", Version)
      End Sub
    End Class

    ''' <summary>
    ''' What is known of one archived object before it is created.
    ''' </summary>
    Private Class ObjectDeserialisationInfo
      Public Property ObjectName As String
      Public Property ObjectGuid As Guid
      Public Property PluginGuid As Guid
      Public Property PluginVersion As String
      Public Property Reader As GH_IReader
    End Class

  End Class

  ''' <summary>
  ''' A document with the documents nested in its clusters, at any depth.
  ''' </summary>
  Public Class GH_DocumentTree
    Private ReadOnly m_documents As New List(Of GH_Document)

    Public Sub New(ByVal root As GH_Document)
      Collect(root)
    End Sub

    Private Sub Collect(ByVal document As GH_Document)
      If document Is Nothing OrElse m_documents.Contains(document) Then Return
      m_documents.Add(document)
      For Each obj As IGH_DocumentObject In document.Objects
        Dim cluster As Special.GH_Cluster = TryCast(obj, Special.GH_Cluster)
        If cluster IsNot Nothing Then Collect(cluster.m_internalDocument)
      Next
    End Sub

    ''' <summary>
    ''' The root document first, then the nested documents depth-first.
    ''' </summary>
    Public ReadOnly Property FlatCollection As IEnumerable(Of GH_Document)
      Get
        Return m_documents
      End Get
    End Property

    ''' <summary>
    ''' Writes one line per document of the tree: its name and its object count.
    ''' </summary>
    Public Sub AppendToDebugLog(ByVal writer As GH_DebugDescriptionWriter)
      writer.WriteLine("Document tree: {0} document(s)", m_documents.Count)
      For Each document As GH_Document In m_documents
        writer.WriteLine("{0} ({1} objects)", document.DisplayName, document.ObjectCount)
      Next
    End Sub
  End Class

  ''' <summary>
  ''' When a solution ran and how long it took.
  ''' </summary>
  Public Structure GH_SolutionSpan
    Public ReadOnly Start As DateTime
    Public ReadOnly Duration As TimeSpan

    Public Sub New(ByVal start As DateTime, ByVal duration As TimeSpan)
      Me.Start = start
      Me.Duration = duration
    End Sub
  End Structure
End Namespace
