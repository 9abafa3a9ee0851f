' Saves a GH_Document to a GH_IO chunk archive, restores it from one, and tracks whether it and
' its nested documents hold unsaved changes. Write stamps the plugin version, then emits the
' header, preview boundary, properties, state server, panel layout, optional value table and
' author, a list of the libraries the objects come from, and finally one indexed chunk per object.
' Read finds the same chunks by name, offers to download missing plugins, and rebuilds each object
' through the component server. Types it cannot create become placeholder objects that keep the
' plugin information from the archive. Read then adds the objects to the document and clears the
' modified and nested flags.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Components

Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types

Imports Rhino.Geometry

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Document
    Implements GH_ISerializable
    Implements IDisposable
    Implements IComparable(Of GH_Document)
    Implements IGH_DebugDescription

#Region "Basics"

#End Region

#Region "Read & Write"
    ''' <summary>
    ''' Gets or sets the file path of this document.
    ''' </summary>
    Public Property FilePath As String
      Get
        Return m_filepath
      End Get
      Set(value As String)
        ' An empty string is folded into Nothing, so "" and Nothing both mean "no path" and
        ' switching between them raises no change event.
        If String.IsNullOrEmpty(value) Then
          value = Nothing
        End If
        If value Is Nothing AndAlso FilePath Is Nothing Then
          Return
        End If
        ' Only a real change gets past this point, so OnFilePathChanged fires once for each
        ' distinct new path.
        If value IsNot Nothing AndAlso FilePath IsNot Nothing AndAlso value = FilePath Then
          Return
        End If

        Dim oldPath As String = FilePath
        m_filepath = value
        ' The project name is cleared first so it stays Nothing if Path.GetFileName throws on a
        ' malformed path; that exception is swallowed. For example, "D:\defs\bridge.gh" gives
        ' "bridge.gh".
        Properties.ProjectFileName = Nothing
        If Not String.IsNullOrEmpty(value) Then
          Try
            Properties.ProjectFileName = Path.GetFileName(value)
          Catch ex As Exception
          End Try
        End If
        OnFilePathChanged(oldPath, FilePath)
      End Set
    End Property

    ''' <summary>
    ''' Returns the file name of this document or the nickname of its owner
    ''' if the document is nested.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
      Get
        Dim nameProxy As String = String.Empty

        ' A nested document is named after its owner, e.g. an owner with nickname "Beam" gives
        ' "[Edit: Beam]", or "[Edit: Beam]*" when modified. The "invalid" and "unnamed" results
        ' never get the asterisk.
        If Owner IsNot Nothing Then
          Dim iname As IGH_InstanceDescription = TryCast(Owner, IGH_InstanceDescription)
          If (iname IsNot Nothing) Then
            nameProxy = String.Format("[Edit: {0}]", iname.NickName)
          Else
            nameProxy = String.Format("[Edit: {0}]", Owner.ToString())
          End If
        ElseIf IsFilePathDefined Then
          Try
            nameProxy = Path.GetFileNameWithoutExtension(Me.FilePath)
          Catch
            Return "invalid"
          End Try
        Else
          Return "unnamed"
        End If

        If IsModified Then
          Return nameProxy & "*"
        End If
        Return nameProxy
      End Get
    End Property

    ''' <summary>
    ''' Use <see cref="DisplayName"/> instead.
    ''' </summary>
    <Obsolete("This property is obsolete, please use the DisplayName property instead")>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property FileNameProxy As String
      Get
        Return DisplayName
      End Get
    End Property

    ''' <summary>
    ''' Links this file's path to the active Rhino document's path through the association server,
    ''' and only when both paths are non-empty.
    ''' </summary>
    Public Sub AssociateWithRhinoDocument()
      If Not IsFilePathDefined Then
        Return
      End If

      Dim rhinoPath As String = Instances.ActiveRhinoDoc.Path
      If String.IsNullOrEmpty(rhinoPath) Then
        Return
      End If

      Instances.DocumentAssociationServer.Associate(rhinoPath, FilePath)
    End Sub

    ''' <summary>
    ''' Serialises the whole Objects collection; the overload below does the actual work.
    ''' </summary>
    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      Return Write(writer, Objects)
    End Function

    ''' <summary>
    ''' Any subset of objects can be written, because both the library list and the object list are
    ''' built from objList alone. The method always returns True; failures of single objects are
    ''' only recorded as archive messages.
    ''' </summary>
    Public Function Write(writer As GH_IWriter, objList As IList(Of IGH_DocumentObject)) As Boolean
      writer.AddMessage(String.Format("Plugin version: {0}", Versioning.VersionString), GH_Message_Type.info)
      writer.SetVersion("plugin_version", Versioning.Version)
      WriteDocumentHeader(writer)
      WritePreviewBoundary(writer)
      Properties.Write(writer)
      StateServer.Write(writer)
      RemotePanelLayout.Write(writer)
      ' The value table chunk exists only when it has entries, and Read treats a missing chunk as
      ' no table.
      If _valueTable IsNot Nothing AndAlso _valueTable.Count > 0 Then
        _valueTable.Write(writer.CreateChunk("ValueTable"))
      End If
      ' An empty author is not written. A non-empty one is written through GH_Author's own Write,
      ' so the DirectCast needs Author to be that concrete type.
      If Author IsNot Nothing AndAlso Not Author.IsEmpty Then
        Dim authorChunk As GH_IWriter = writer.CreateChunk("Author")
        DirectCast(Author, GH_Author).Write(authorChunk)
      End If
      WriteLibraryList(writer, objList)
      WriteObjectList(writer, objList, "DefinitionObjects")
      Return True
    End Function

    Private Sub WritePreviewBoundary(writer As GH_IWriter)
      Dim boundary As GH_PreviewBoundary = PreviewBoundary
      If boundary IsNot Nothing Then
        ' Without a boundary no chunk is written, and ReadPreviewBoundary then restores Nothing.
        writer = writer.CreateChunk("PreviewBoundary")
        boundary.Write(writer)
      End If
    End Sub

    Private Sub WriteDocumentHeader(writer As GH_IWriter)
      Dim header As GH_IWriter = writer.CreateChunk("DocumentHeader")
      header.SetGuid("DocumentID", DocumentID)
      header.SetDrawingColor("PreviewNormal", PreviewColour)
      header.SetDrawingColor("PreviewSelected", PreviewColourSelected)

      ' The preview mode is stored as text that Read matches case-insensitively. An unknown enum
      ' value is saved as "Wireframe" with an error message, which matches what Read does with
      ' unknown text.
      Select Case PreviewMode
        Case GH_PreviewMode.Disabled
          header.SetString("Preview", "Disabled")
        Case GH_PreviewMode.Wireframe
          header.SetString("Preview", "Wireframe")
        Case GH_PreviewMode.Shaded
          header.SetString("Preview", "Shaded")
        Case Else
          header.SetString("Preview", "Wireframe")
          header.AddComment("Preview mode has been set to default")
          header.AddMessage("Preview mode unrecognized. Preview has been set to Wireframe.", GH_Message_Type.[error])
      End Select

      ' Only the Selected filter is written; Read falls back to None when the key is absent.
      If PreviewFilter = GH_PreviewFilter.Selected Then
        header.SetString("PreviewFilter", "Selection")
      End If

      ' The mesh type is stored as its integer value; Read uses 1 when this key is missing.
      header.SetInt32("PreviewMeshType", CInt(PreviewMeshType))
      Dim meshParams As MeshingParameters = PreviewCustomMeshParameters
      ' The fifteen meshing settings use the same keys that ReadDocumentHeader reads back, so a
      ' key renamed on one side must also be renamed on the other.
      If meshParams IsNot Nothing Then
        Dim meshChunk As GH_IWriter = header.CreateChunk("MeshParams")
        meshChunk.SetBoolean("RefineGrid", meshParams.RefineGrid)
        meshChunk.SetBoolean("JaggedSeams", meshParams.JaggedSeams)
        meshChunk.SetBoolean("SimplePlanes", meshParams.SimplePlanes)
        meshChunk.SetBoolean("ComputeCurvature", meshParams.ComputeCurvature)
        meshChunk.SetInt32("GridMinCount", meshParams.GridMinCount)
        meshChunk.SetInt32("GridMaxCount", meshParams.GridMaxCount)
        meshChunk.SetDouble("Tolerance", meshParams.Tolerance)
        meshChunk.SetDouble("GridAngle", meshParams.GridAngle)
        meshChunk.SetDouble("RefineAngle", meshParams.RefineAngle)
        meshChunk.SetDouble("GridAspectRatio", meshParams.GridAspectRatio)
        meshChunk.SetDouble("MinimumTolerance", meshParams.MinimumTolerance)
        meshChunk.SetDouble("GridAmplification", meshParams.GridAmplification)
        meshChunk.SetDouble("RelativeTolerance", meshParams.RelativeTolerance)
        meshChunk.SetDouble("MinimumEdgeLength", meshParams.MinimumEdgeLength)
        meshChunk.SetDouble("MaximumEdgeLength", meshParams.MaximumEdgeLength)
      End If
    End Sub

    ''' <summary>
    ''' A null list is written as an empty collection with ObjectCount 0. ObjectCount is the full
    ''' list length, null entries included. A list of three with index 1 null gives ObjectCount 3
    ''' but only chunks Object(0) and Object(2), so reading later reports one missing object chunk.
    ''' </summary>
    Private Sub WriteObjectList(writer As GH_IWriter, objectList As IList(Of IGH_DocumentObject), collectionName As String)
      If objectList Is Nothing Then
        objectList = New List(Of IGH_DocumentObject)()
      End If

      Dim listChunk As GH_IWriter = writer.CreateChunk(collectionName)
      listChunk.SetInt32("ObjectCount", objectList.Count)

      For i As Integer = 0 To objectList.Count - 1
        If objectList(i) Is Nothing Then
          listChunk.AddMessage("Object is a null reference. Document index: " & i, GH_Message_Type.[error])
        Else
          ' Each object chunk is keyed by its list index and carries the type GUID and name, so a
          ' reader can identify the object without opening its container.
          Dim objectChunk As GH_IWriter = listChunk.CreateChunk("Object", i)
          objectChunk.SetGuid("GUID", objectList(i).ComponentGuid)
          objectChunk.SetString("Name", objectList(i).Name)

          ' A placeholder re-saves the plugin id and version it was loaded with, so plugin
          ' references survive a save made without that plugin. Real objects get a "Lib" id only
          ' when they come from a non-core assembly, and they never get a "LibVer".
          Dim placeholder As IGH_PlaceholderObject = TryCast(objectList(i), IGH_PlaceholderObject)
          If placeholder IsNot Nothing Then
            objectChunk.SetGuid("Lib", placeholder.PluginInfo.Id)
            objectChunk.SetString("LibVer", placeholder.PluginInfo.Version)
          Else
            Dim assemblyInfo As GH_AssemblyInfo = Instances.ComponentServer.FindAssemblyByObject(objectList(i))
            If assemblyInfo IsNot Nothing AndAlso Not assemblyInfo.IsCoreLibrary Then
              objectChunk.SetGuid("Lib", assemblyInfo.Id)
            End If
          End If

          ' If Write returns False, the chunk is kept and only a warning is added. If it throws,
          ' the partly written chunk is removed, so the index is missing on read, while
          ' ObjectCount still counts it.
          Try
            Dim container As GH_IWriter = objectChunk.CreateChunk("Container")
            If Not objectList(i).Write(container) Then
              listChunk.AddMessage(objectList(i).NickName & " did not serialize itself correctly. However, this might not be a fatal error so the object has not been removed from the archive. Please be vigilant when opening this file.", GH_Message_Type.[error])
            End If
          Catch ex As Exception
            listChunk.RemoveChunk(objectChunk)
            listChunk.AddMessage(String.Format("GH_Object {0} {{{1}}} failed to serialize itself.", objectList(i).NickName, objectList(i).ComponentGuid), GH_Message_Type.[error])
          End Try
        End If
      Next
    End Sub

    Private Sub WriteLibraryList(writer As GH_IWriter, objList As IEnumerable(Of IGH_DocumentObject))
      ' Libraries are deduplicated by (Id, Version), so two versions of one plugin both appear but
      ' repeated objects from one plugin add a single entry.
      Dim known As New HashSet(Of (Guid, String))()
      Dim libraries As New List(Of PluginInfo)()

      For Each obj As IGH_DocumentObject In objList
        Dim placeholder As IGH_PlaceholderObject = TryCast(obj, IGH_PlaceholderObject)
        If placeholder IsNot Nothing Then
          Dim plugin As PluginInfo = placeholder.PluginInfo
          If known.Add((plugin.Id, plugin.Version)) Then
            libraries.Add(plugin)
          End If
        Else
          Dim assemblyInfo As GH_AssemblyInfo = Instances.ComponentServer.FindAssemblyByObject(obj)
          If assemblyInfo IsNot Nothing AndAlso known.Add((assemblyInfo.Id, assemblyInfo.Version)) Then
            ' The core library is described from the executing assembly's version rather than from
            ' the assembly info.
            If assemblyInfo.IsCoreLibrary Then
              libraries.Add(New PluginInfo("Grasshopper", "Example Software Group", Assembly.GetExecutingAssembly().GetName().Version.ToString()))
            Else
              libraries.Add(New PluginInfo(assemblyInfo))
            End If
          End If
        End If
      Next

      ' When no object maps to a library, for instance with an empty objList, no "GHALibraries"
      ' chunk is written.
      If libraries.Count = 0 Then
        Return
      End If

      ' Entries are sorted by Id and then by Version descending, and written as indexed "Library"
      ' chunks with a "Count" item.
      libraries = libraries.OrderBy(Function(x) x.Id).ThenByDescending(Function(x) x.Version).ToList()
      Dim librariesChunk As GH_IWriter = writer.CreateChunk("GHALibraries")
      librariesChunk.SetInt32("Count", libraries.Count)
      For i As Integer = 0 To libraries.Count - 1
        Dim libraryChunk As GH_IWriter = librariesChunk.CreateChunk("Library", i)
        libraries(i).Write(libraryChunk)
      Next
    End Sub

    Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      ' The attribute cache and the undo history are discarded first, so no undo record from
      ' before the load remains.
      DestroyAttributeCache()
      If UndoServer IsNot Nothing Then
        UndoServer.Clear()
      End If

      reader.AddMessage(String.Format("Plugin version: {0}", Versioning.VersionString), GH_Message_Type.info)
      m_archive_location = reader.ArchiveLocation
      m_archive_version = reader.GetVersion("plugin_version")
      ' A version mismatch only adds a message; reading goes on either way.
      If m_archive_version < Versioning.Version Then
        reader.AddMessage(String.Format("Archive file written with older version: {0}", m_archive_version), GH_Message_Type.info)
      ElseIf m_archive_version > Versioning.Version Then
        reader.AddMessage(String.Format("Archive file written with newer version: {0}", m_archive_version), GH_Message_Type.warning)
        reader.AddMessage("Grasshopper files are not necessarily forwards compatible and this file might not deserialize correctly", GH_Message_Type.warning)
      End If

      ReadDocumentHeader(reader)
      ReadPreviewBoundary(reader)
      Properties.Read(reader)
      StateServer.Read(reader)

      ' The value table is reset, so a table from earlier contents does not survive loading an
      ' archive that has none.
      _valueTable = Nothing
      Dim valueChunk As GH_IReader = reader.FindChunk("ValueTable")
      If valueChunk IsNot Nothing Then
        _valueTable = New GH_SettingsServer(Guid.NewGuid().ToString(), False)
        _valueTable.Read(valueChunk)
      End If

      Dim docAuthor As New GH_Author()
      docAuthor.Clear()
      Dim authorChunk As GH_IReader = reader.FindChunk("Author")
      If authorChunk IsNot Nothing Then
        docAuthor.Read(authorChunk)
      End If
      If m_archive_version < New GH_Version(0, 9, 11) Then
        docAuthor.Copyright = Properties.CopyRight
      End If
      m_author = docAuthor

      ' The archive's plugin list is passed on so that placeholders created for unknown types can
      ' record which plugin they need.
      Dim plugins As List(Of PluginInfo) = HarvestPluginInfo(reader)
      Dim loadedObjects As IEnumerable(Of IGH_DocumentObject) = ReadObjectList(reader, "DefinitionObjects", plugins)
      If loadedObjects Is Nothing Then
        reader.AddMessage("An error occurred during document object parsing", GH_Message_Type.[error])
      End If

      ' InternalAddObject is given Objects.Count as the index, so objects are appended in archive
      ' order. AddedToDocument runs only for objects that were accepted.
      _state = GH_ProcessStep.PreProcess
      For Each obj As IGH_DocumentObject In loadedObjects
        If InternalAddObject(obj, Objects.Count) Then
          obj.AddedToDocument(Me)
        End If
      Next

      ' Groups are expired, proxy sources repaired and the cache cleared only after every object
      ' is in the document, so these steps can see all loaded objects.
      ExpireGroups()
      reader.AddMessage("Object list read", GH_Message_Type.info)
      RepairProxySources()
      DestroyAttributeCache()
      RemotePanelLayout.Read(reader)

      ' Read returns True even when objects failed; such problems reach the caller only as reader
      ' messages. Setting IsModified to False raises ModifiedChanged only if the flag was True
      ' before.
      Context = GH_DocumentContext.Open
      IsModified = False
      Nested = False
      Return True
    End Function

    Private Sub ReadPreviewBoundary(reader As GH_IReader)
      ' The boundary is cleared first, so an archive without the chunk leaves no boundary from
      ' earlier contents.
      PreviewBoundary = Nothing
      reader = reader.FindChunk("PreviewBoundary")
      If reader IsNot Nothing Then
        Dim boundary As New GH_PreviewBoundary()
        boundary.Read(reader)
        PreviewBoundary = boundary
      End If
    End Sub

    Private Sub ReadDocumentHeader(reader As GH_IReader)
      Dim header As GH_IReader = reader.FindChunk("DocumentHeader")
      ' The older chunk name "DefinitionHeader" is accepted as well. If neither chunk exists,
      ' every header value keeps its current setting.
      If header Is Nothing Then
        header = reader.FindChunk("DefinitionHeader")
      End If
      If header Is Nothing Then
        reader.AddMessage("Document Header chunk could not be found. File might be corrupt.", GH_Message_Type.[error])
        Return
      End If

      ' A fresh ID is created first and replaced only when the archive stores one, so an archive
      ' without an ID still gives a unique document ID.
      m_documentId = Guid.NewGuid()
      header.TryGetGuid("DocumentID", m_documentId)

      ' Defaults are a semi-transparent red and green (alpha 150). TryGetDrawingColor then
      ' overwrites the backing fields directly, and only when the key exists.
      PreviewColour = Color.FromArgb(150, 150, 0, 0)
      PreviewColourSelected = Color.FromArgb(150, 0, 150, 0)
      header.TryGetDrawingColor("PreviewNormal", m_previewColour)
      header.TryGetDrawingColor("PreviewSelected", m_previewColourSelected)

      ' The stored text is upper-cased with the invariant culture, so "Shaded", "shaded" and
      ' "SHADED" all select the same mode.
      Select Case header.GetString("Preview").ToUpperInvariant()
        Case "DISABLED"
          PreviewMode = GH_PreviewMode.Disabled
        Case "WIREFRAME"
          PreviewMode = GH_PreviewMode.Wireframe
        Case "SHADED"
          PreviewMode = GH_PreviewMode.Shaded
        Case Else
          header.AddMessage("Preview mode unrecognized. Preview has been set to Wireframe.", GH_Message_Type.[error])
          PreviewMode = GH_PreviewMode.Wireframe
      End Select

      m_previewFilter = GH_PreviewFilter.None
      If header.ItemExists("PreviewFilter") Then
        Dim filter As String = header.GetString("PreviewFilter").ToUpperInvariant()
        If filter = "SELECTION" Then
          m_previewFilter = GH_PreviewFilter.Selected
        End If
      End If

      ' The mesh type defaults to 1 when the key is absent. CType does not check that the integer
      ' is a defined GH_PreviewMesh value.
      Dim meshType As Integer = 1
      header.TryGetInt32("PreviewMeshType", meshType)
      PreviewMeshType = CType(meshType, GH_PreviewMesh)

      PreviewCustomMeshParameters = Nothing
      Dim meshChunk As GH_IReader = header.FindChunk("MeshParams")
      If meshChunk IsNot Nothing Then
        ' FastRenderMesh is only the starting point, since all fifteen fields are overwritten. If
        ' any Get call throws, the assignment never happens and PreviewCustomMeshParameters stays
        ' Nothing.
        Try
          PreviewCustomMeshParameters = New MeshingParameters(MeshingParameters.FastRenderMesh) With {
            .RefineGrid = meshChunk.GetBoolean("RefineGrid"),
            .JaggedSeams = meshChunk.GetBoolean("JaggedSeams"),
            .SimplePlanes = meshChunk.GetBoolean("SimplePlanes"),
            .ComputeCurvature = meshChunk.GetBoolean("ComputeCurvature"),
            .GridMinCount = meshChunk.GetInt32("GridMinCount"),
            .GridMaxCount = meshChunk.GetInt32("GridMaxCount"),
            .Tolerance = meshChunk.GetDouble("Tolerance"),
            .GridAngle = meshChunk.GetDouble("GridAngle"),
            .RefineAngle = meshChunk.GetDouble("RefineAngle"),
            .GridAspectRatio = meshChunk.GetDouble("GridAspectRatio"),
            .MinimumTolerance = meshChunk.GetDouble("MinimumTolerance"),
            .GridAmplification = meshChunk.GetDouble("GridAmplification"),
            .RelativeTolerance = meshChunk.GetDouble("RelativeTolerance"),
            .MinimumEdgeLength = meshChunk.GetDouble("MinimumEdgeLength"),
            .MaximumEdgeLength = meshChunk.GetDouble("MaximumEdgeLength")
          }
        Catch ex As Exception
          reader.AddMessage("Document Meshing Parameters could not be deserialized", GH_Message_Type.[error])
        End Try
      End If
    End Sub

    ''' <summary>
    ''' A missing collection chunk gives an empty list, not Nothing. Object headers are collected
    ''' first, the install prompt runs next, and only then are objects created, so newly installed
    ''' plugins can be used.
    ''' </summary>
    Private Function ReadObjectList(reader As GH_IReader, collection As String, plugins As List(Of PluginInfo)) As IEnumerable(Of IGH_DocumentObject)
      Dim objectList As New List(Of IGH_DocumentObject)()
      Dim listChunk As GH_IReader = reader.FindChunk(collection)
      If listChunk Is Nothing Then
        reader.AddMessage("Cannot find Object chunk: " & collection, GH_Message_Type.[error])
        reader.AddMessage("File deserialization will not work.", GH_Message_Type.[error])
        Return objectList
      End If

      Dim infos As ObjectDeserialisationInfo() = GetObjectAndPluginInfo(listChunk)
      InstallMissingObjects(reader, infos)

      For Each info As ObjectDeserialisationInfo In infos
        Dim container As GH_IReader = info.Reader.FindChunk("Container")
        If container Is Nothing Then
          reader.AddMessage("Object container chunk could not be found in file.", GH_Message_Type.[error])
        Else
          ' EmitObject returns Nothing for a type GUID the component server cannot create. In that
          ' case a placeholder is built, with the archive plugin whose Id matches the object's
          ' "Lib" GUID, or with Nothing when none matches.
          Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(info.ObjectGuid)
          If obj Is Nothing Then
            Dim plugin As PluginInfo = Nothing
            For Each candidate As PluginInfo In plugins
              If candidate.Id = info.PluginGuid Then
                plugin = candidate
                Exit For
              End If
            Next

            ' The container's contents decide the placeholder kind: parameter keys are checked
            ' first, and anything else becomes a component placeholder.
            If IsProbablyParameter(container) Then
              obj = New GH_PlaceholderParameter(info.ObjectGuid, info.ObjectName, plugin)
            ElseIf IsProbablyComponent(container) Then
              obj = New GH_PlaceholderComponent(info.ObjectGuid, info.ObjectName, plugin)
            Else
              obj = New GH_PlaceholderComponent(info.ObjectGuid, info.ObjectName, plugin)
            End If
          End If

          ' Attributes must exist before Read, so the container can restore layout data into them.
          If obj.Attributes Is Nothing Then
            obj.CreateAttributes()
          End If

          Try
            ' Only objects that read back successfully are kept, and their layout is recomputed. A
            ' placeholder that returns False is dropped without a message, while any exception
            ' drops the object and records its name, GUID and exception text.
            If obj.Read(container) Then
              objectList.Add(obj)
              obj.Attributes.PerformLayout()
            ElseIf Not GetType(IGH_PlaceholderObject).IsAssignableFrom(obj.GetType()) Then
              Dim message As String = String.Format("Object '{0}' {{{1}}} failed to deserialize itself.", info.ObjectName, info.ObjectGuid)
              reader.AddMessage(message, GH_Message_Type.[error])
            End If
          Catch ex As Exception
            Dim message As String = String.Format("Object '{0}' {{{1}}} failed to deserialize itself: {2}", info.ObjectName, info.ObjectGuid, ex.Message)
            reader.AddMessage(message, GH_Message_Type.[error])
          End Try
        End If
      Next

      Return objectList
    End Function

    ''' <summary>
    ''' A container is taken as a component's when it has an input or output parameter chunk at
    ''' index 0.
    ''' </summary>
    Private Shared Function IsProbablyComponent(container As GH_IReader) As Boolean
      If container.ChunkExists("param_input", 0) Then
        Return True
      End If
      If container.ChunkExists("param_output", 0) Then
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' A container is taken as a parameter's when it stores any of the parameter items
    ''' "SourceCount", "Optional" or "Access".
    ''' </summary>
    Private Shared Function IsProbablyParameter(container As GH_IReader) As Boolean
      If container.ItemExists("SourceCount") Then
        Return True
      End If
      If container.ItemExists("Optional") Then
        Return True
      End If
      If container.ItemExists("Access") Then
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Reads only the header items of each indexed object chunk. Missing indices are reported and
    ''' skipped, so the result can be shorter than ObjectCount. "Lib" and "LibVer" are optional and
    ''' default to Guid.Empty and an empty string.
    ''' </summary>
    Private Function GetObjectAndPluginInfo(reader As GH_IReader) As ObjectDeserialisationInfo()
      Dim count As Integer = reader.GetInt32("ObjectCount")
      Dim infos As New List(Of ObjectDeserialisationInfo)(count)

      For i As Integer = 0 To count - 1
        Dim objectChunk As GH_IReader = reader.FindChunk("Object", i)
        If objectChunk Is Nothing Then
          reader.AddMessage("Missing object chunk in archive. An object could not be found in the document,it will be missing once the file is loaded.", GH_Message_Type.[error])
        Else
          Dim objectName As String = objectChunk.GetString("Name")
          Dim objectGuid As Guid = objectChunk.GetGuid("GUID")
          Dim libraryGuid As Guid = Guid.Empty
          objectChunk.TryGetGuid("Lib", libraryGuid)
          Dim libraryVersion As String = String.Empty
          objectChunk.TryGetString("LibVer", libraryVersion)

          infos.Add(New ObjectDeserialisationInfo() With {
            .ObjectName = objectName,
            .ObjectGuid = objectGuid,
            .PluginGuid = libraryGuid,
            .PluginVersion = libraryVersion,
            .Reader = objectChunk
          })
        End If
      Next

      Return infos.ToArray()
    End Function

    Private Sub InstallMissingObjects(reader As GH_IReader, infos As ObjectDeserialisationInfo())
      ' The prompt runs only when the user setting allows it.
      If Not CentralSettings.TryDownloadMissingPlugins Then
        Return
      End If

      Dim missing As New Dictionary(Of Guid, ObjectDeserialisationInfo)()
      ' Each unknown type is listed once, even if the archive has many instances. Types already
      ' ignored this session and types the component server has cached are left out.
      For Each info As ObjectDeserialisationInfo In infos
        If Not missing.ContainsKey(info.ObjectGuid) AndAlso
           Not IgnoredUnknowns.Contains(info.ObjectGuid) AndAlso
           Not Instances.ComponentServer.IsObjectCached(info.ObjectGuid) Then
          missing.Add(info.ObjectGuid, info)
        End If
      Next

      If missing.Count = 0 Then
        Return
      End If

      ' Without a UI no dialog can be shown, so an exception report is filed instead and loading
      ' continues with placeholders.
      If Rhino.RhinoApp.IsRunningHeadless Then
        Rhino.Runtime.HostUtils.ExceptionReport(New Exception("GH - Missing Definition Objects"))
        Return
      End If

      Dim plugins As List(Of PluginInfo) = HarvestPluginInfo(reader)
      Dim items As New List(Of ListViewItem)(missing.Count)
      For Each info As ObjectDeserialisationInfo In missing.Values
        Dim item As New ListViewItem(info.ObjectName) With {.Tag = info}
        AppendPluginListItems(item, info.PluginGuid, plugins)
        items.Add(item)
      Next

      Dim form As New GH_UnrecognizedObjectsForm()
      For Each item As ListViewItem In items
        form.ListView.Items.Add(item)
      Next

      ' The dialog is modal and owned by the editor when one exists, otherwise by the main Rhino
      ' window, so reading waits until the user closes it.
      GH_WindowsFormUtil.CenterFormOnEditor(form, True)
      If Instances.DocumentEditor IsNot Nothing Then
        form.ShowDialog(Instances.DocumentEditor)
      Else
        form.ShowDialog(Win32.MainRhinoWindow())
      End If
      form.Dispose()

      ' Every listed GUID is added to the ignore set however the dialog was closed, so later loads
      ' in this session do not prompt for these types again.
      IgnoredUnknowns.UnionWith(missing.Keys)
    End Sub
#End Region

#Region "State flags"
    ''' <summary>
    ''' True if the document contains changes compare to the <seealso cref="FilePath"/> on disc.
    ''' </summary>
    Public Property IsModified As Boolean
      Get
        Return m_modified
      End Get
      Set(value As Boolean)
        ' ModifiedChanged is raised only when the flag actually changes, so repeated calls to
        ' Modified raise it once.
        If m_modified <> value Then
          m_modified = value
          OnModifiedChanged()
        End If
      End Set
    End Property

    ''' <summary>
    ''' Gets the number of modified documents in the document tree, excluding this one.
    ''' </summary>
    Public ReadOnly Property ModifiedSubsidiaries As Integer
      Get
        Dim count As Integer = 0
        ' A new document tree is built on every call; the count covers every document in it except
        ' this one.
        Dim tree As GH_DocumentTree = ConstructDocumentTree()
        For Each doc As GH_Document In tree.FlatCollection
          If doc IsNot Me AndAlso doc.IsModified Then
            count += 1
          End If
        Next
        Return count
      End Get
    End Property

    Public Sub Modified()
      IsModified = True
    End Sub

    ''' <summary>
    ''' Removes every other document in this document's tree from the document server and returns
    ''' how many were removed.
    ''' </summary>
    Public Function CloseAllSubsidiaries() As Integer
      Dim count As Integer = 0
      Dim tree As GH_DocumentTree = ConstructDocumentTree()
      For Each doc As GH_Document In tree.FlatCollection
        If doc IsNot Me Then
          count += 1
          Instances.DocumentServer.RemoveDocument(doc)
        End If
      Next
      Return count
    End Function

    ''' <summary>
    ''' Asks the owner of each modified nested document to take in its changes. Documents without an
    ''' owner are skipped and not counted, and this method does not reset their IsModified flags.
    ''' </summary>
    Public Function UpdateAllSubsidiaries() As Integer
      Dim count As Integer = 0
      Dim tree As GH_DocumentTree = ConstructDocumentTree()
      For Each doc As GH_Document In tree.FlatCollection
        If doc IsNot Me AndAlso doc.IsModified Then
          Dim docOwner As IGH_DocumentOwner = doc.Owner
          If docOwner IsNot Nothing Then
            count += 1
            docOwner.DocumentModified(doc)
          End If
        End If
      Next
      Return count
    End Function

    ''' <summary>
    ''' Returns a new tree rooted at this document on each call, so it reflects the nesting at the
    ''' moment of the call.
    ''' </summary>
    Public Function ConstructDocumentTree() As GH_DocumentTree
      Return New GH_DocumentTree(Me)
    End Function
#End Region
  End Class
End Namespace
