Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Keeps the documents that are open in this session, in the order they were added.
  ''' </summary>
  Public Class GH_DocumentServer
    Implements IEnumerable(Of GH_Document)

    Private ReadOnly m_documents As New List(Of GH_Document)

    Public Event DocumentAdded(ByVal sender As GH_DocumentServer, ByVal doc As GH_Document)
    Public Event DocumentRemoved(ByVal sender As GH_DocumentServer, ByVal doc As GH_Document)

    Public ReadOnly Property DocumentCount As Integer
      Get
        Return m_documents.Count
      End Get
    End Property

    ''' <summary>Number of open documents with unsaved changes.</summary>
    Public ReadOnly Property ModifiedDocumentCount As Integer
      Get
        Dim count As Integer = 0
        For Each doc As GH_Document In m_documents
          If doc.IsModified Then count += 1
        Next
        Return count
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As GH_Document
      Get
        Return m_documents(index)
      End Get
    End Property

    Public Function Contains(ByVal doc As GH_Document) As Boolean
      Return m_documents.Contains(doc)
    End Function

    ''' <summary>Index of the open document saved at the given file path, or -1.</summary>
    Public Function IndexOf(ByVal filePath As String) As Integer
      For i As Integer = 0 To m_documents.Count - 1
        If m_documents(i).IsFilePathDefined AndAlso String.Equals(m_documents(i).FilePath, filePath, StringComparison.OrdinalIgnoreCase) Then Return i
      Next
      Return -1
    End Function

    Public Function AddNewDocument() As GH_Document
      Dim doc As New GH_Document()
      AddDocument(doc)
      Return doc
    End Function

    Public Sub AddDocument(ByVal doc As GH_Document)
      If doc Is Nothing OrElse m_documents.Contains(doc) Then Return
      m_documents.Add(doc)
      RaiseEvent DocumentAdded(Me, doc)
    End Sub

    ''' <summary>
    ''' Opens the file at the given path and adds its document. A file that is already open gives
    ''' the open document. Returns Nothing when the file cannot be read.
    ''' </summary>
    Public Function AddDocument(ByVal filePath As String, ByVal makeActive As Boolean) As GH_Document
      Dim index As Integer = IndexOf(filePath)
      Dim doc As GH_Document
      If index >= 0 Then
        doc = m_documents(index)
      Else
        Dim io As New GH_DocumentIO()
        If Not io.Open(filePath) Then Return Nothing
        AddDocument(io.Document)
        doc = io.Document
      End If
      ' The active canvas shows the document when asked to.
      If makeActive AndAlso Instances.ActiveCanvas IsNot Nothing Then Instances.ActiveCanvas.Document = doc
      Return doc
    End Function

    Public Sub RemoveDocument(ByVal doc As GH_Document)
      If Not m_documents.Remove(doc) Then Return
      RaiseEvent DocumentRemoved(Me, doc)
      ' The inside of a cluster, opened for editing, goes back to its cluster.
      If doc.Owner IsNot Nothing Then doc.Owner.DocumentClosed(doc) Else doc.Dispose()
    End Sub

    ''' <summary>Removes the document from the list without disposing of it.</summary>
    Public Sub SafeRemoveDocument(ByVal doc As GH_Document)
      If m_documents.Remove(doc) Then RaiseEvent DocumentRemoved(Me, doc)
    End Sub

    Public Sub RemoveAllDocuments()
      For Each doc As GH_Document In m_documents.ToArray()
        RemoveDocument(doc)
      Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of GH_Document) Implements IEnumerable(Of GH_Document).GetEnumerator
      Return m_documents.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return m_documents.GetEnumerator()
    End Function
  End Class
End Namespace
