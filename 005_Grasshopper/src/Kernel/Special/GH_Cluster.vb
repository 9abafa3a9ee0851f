Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A component that holds a document of its own. The cluster is identified by the id of that
  ''' document and, when it was loaded from a file, by the file path. Each input hook of the inner
  ''' document is an input of the cluster and each output hook an output, in the hooks' order.
  ''' The cluster owns that document: opened for editing, its changes come back to the cluster.
  ''' </summary>
  Public Class GH_Cluster
    Inherits GH_Component
    Implements IGH_DocumentOwner

    Friend m_internalDocument As GH_Document
    Private m_documentId As Guid = Guid.Empty
    Private m_filePath As String = Nothing
    Private m_previewContent As Boolean = True
    Private ReadOnly m_inputIds As New List(Of Guid)
    Private ReadOnly m_outputIds As New List(Of Guid)

    Public Sub New()
      MyBase.New("Cluster", "Cluster", "Contains a cluster of objects", "Params", "Util")
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ClusterAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{4C0A1A2B-6D3E-4F57-8B2E-1C9D5E7A3F60}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Cluster_24x24
      End Get
    End Property

    ''' <summary>The document inside the cluster, Nothing when none was set.</summary>
    Public ReadOnly Property InternalDocument As GH_Document
      Get
        Return m_internalDocument
      End Get
    End Property

    ''' <summary>
    ''' Replaces the internal document; the cluster takes the document's id and one parameter per
    ''' hook of the document (typed as the params the hook feeds or reads, else generic).
    ''' </summary>
    Public Sub SetInternalDocument(ByVal document As GH_Document)
      m_internalDocument = document
      If document IsNot Nothing Then document.Owner = Me
      m_documentId = If(document Is Nothing, Guid.Empty, document.DocumentID)
      Params.Clear()
      m_inputIds.Clear()
      m_outputIds.Clear()
      If document IsNot Nothing Then
        Dim inputs As GH_ClusterInputHook() = document.ClusterInputHooks()
        If inputs IsNot Nothing Then
          For Each hook As GH_ClusterInputHook In inputs
            Params.RegisterInputParam(HookParameter(hook, hook.Recipients, "Input", "in", Params.Input.Count))
            m_inputIds.Add(hook.InstanceGuid)
          Next
        End If
        Dim outputs As GH_ClusterOutputHook() = document.ClusterOutputHooks()
        If outputs IsNot Nothing Then
          For Each hook As GH_ClusterOutputHook In outputs
            Params.RegisterOutputParam(HookParameter(hook, hook.Sources, "Output", "out", Params.Output.Count))
            m_outputIds.Add(hook.InstanceGuid)
          Next
        End If
      End If
      Params.OnParametersChanged()
    End Sub

    ''' <summary>
    ''' A copy of the one param a hook is wired to, else a generic param; the hook's own names win.
    ''' </summary>
    Private Shared Function HookParameter(ByVal hook As GH_ClusterHook, ByVal wired As IList(Of IGH_Param), ByVal name As String, ByVal nick As String, ByVal index As Integer) As IGH_Param
      Dim param As IGH_Param
      If wired.Count = 1 AndAlso Not TypeOf wired(0) Is GH_ClusterHook Then
        param = GH_ComponentParamServer.CreateDuplicate(wired(0))
        ' The copy's wires are the inside ones; the cluster's own are made outside.
        param.RemoveAllSources()
      Else
        param = New Param_GenericObject()
        param.Name = String.Format("{0} {1}", name, index + 1)
        param.NickName = String.Format("{0} {1}", nick, index + 1)
        param.Description = String.Format("Cluster {0} parameter", name.ToLowerInvariant())
      End If
      param.NewInstanceGuid()
      If Not String.IsNullOrEmpty(hook.CustomName) Then param.Name = hook.CustomName
      If Not String.IsNullOrEmpty(hook.CustomNickName) Then param.NickName = hook.CustomNickName
      If Not String.IsNullOrEmpty(hook.CustomDescription) Then param.Description = hook.CustomDescription
      Return param
    End Function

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

    ''' <summary>
    ''' Solves the internal document once per solution: the input trees go into the input hooks,
    ''' the document is solved, and the output hooks' trees come out.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()
      If DA.Iteration > 0 Then Return
      If m_internalDocument Is Nothing Then Return

      For i As Integer = 0 To Math.Min(Params.Input.Count, m_inputIds.Count) - 1
        Dim hook As GH_ClusterInputHook = TryCast(m_internalDocument.FindObject(m_inputIds(i), True), GH_ClusterInputHook)
        If hook Is Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Cluster input hook could not be found")
          Continue For
        End If
        Dim data As IGH_Structure = Params.Input(i).VolatileData
        Dim tree As New GH_Structure(Of IGH_Goo)()
        For p As Integer = 0 To data.PathCount - 1
          Dim path As GH_Path = data.Paths(p)
          tree.EnsurePath(path)
          For Each item As Object In data.Branch(p)
            tree.Append(TryCast(item, IGH_Goo), path)
          Next
        Next
        hook.SetPlaceholderData(tree)
        hook.ExpireSolution(False)
      Next

      m_internalDocument.Enabled = True
      m_internalDocument.NewSolution(False)
      m_internalDocument.Enabled = False

      For i As Integer = 0 To Math.Min(Params.Output.Count, m_outputIds.Count) - 1
        Dim hook As IGH_Param = TryCast(m_internalDocument.FindObject(m_outputIds(i), True), IGH_Param)
        If hook Is Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Cluster output hook could not be found")
          Continue For
        End If
        Params.Output(i).AddVolatileDataTree(hook.VolatileData)
      Next
    End Sub

    ''' <summary>The internal document goes in a chunk of its own; the component writes the parameters.</summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      If m_internalDocument IsNot Nothing Then m_internalDocument.Write(writer.CreateChunk("InternalDocument"))
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Reads the internal document back; the parameters made for its hooks then read their own
    ''' data (and wires).
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim chunk As GH_IReader = reader.FindChunk("InternalDocument")
      If chunk IsNot Nothing Then
        Dim document As New GH_Document()
        If document.Read(chunk) Then
          SetInternalDocument(document)
        Else
          reader.AddMessage("Cluster deserialization failed", GH_Message_Type.error)
        End If
      End If
      Return MyBase.Read(reader)
    End Function

    ''' <summary>A change made inside, once the editor is back on the outer document, solves the cluster again.</summary>
    Public Sub DocumentModified(ByVal document As GH_Document) Implements IGH_DocumentOwner.DocumentModified
      document.IsModified = False
      ExpireSolution(True)
    End Sub
    ''' <summary>Closing the inside on the canvas keeps it: it is the cluster's.</summary>
    Public Sub DocumentClosed(ByVal document As GH_Document) Implements IGH_DocumentOwner.DocumentClosed
      If document.IsModified Then DocumentModified(document)
    End Sub
    Public Function OwnerDocument() As GH_Document Implements IGH_DocumentOwner.OwnerDocument
      Return OnPingDocument()
    End Function
  End Class
End Namespace
