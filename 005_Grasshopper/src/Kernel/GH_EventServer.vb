' Keeps a Grasshopper document in step with changes to Rhino geometry. A GUID table maps each
' Rhino object id to the active objects that registered it, and the event server, while enabled,
' listens to Rhino add, delete, undelete, undo/redo and document-open events. Each event expires
' the matching active objects and raises an update flag. A new solution starts only at the end of
' an undo recording, a redo or a non-reference open, and only if the flag is set and the owning
' document is enabled. CreateGuidTable fills the table, so until it runs no event matches
' anything.
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel
    ''' <summary>
    ''' Buckets ids by Guid.GetHashCode, and each bucket holds every id that shares that hash, so
    ''' ids that collide stay apart and are told apart by full equality.
    ''' </summary>
    Public Class GH_ID_Table
        Private m_table As Dictionary(Of Integer, GH_ID_Map)

        Public Sub New()
            m_table = New Dictionary(Of Integer, GH_ID_Map)
        End Sub
        ''' <summary>
        ''' Two distinct GUIDs with the same hash share one GH_ID_Map, but each gets its own object
        ''' list. Registering the same object twice under one id leaves a single entry.
        ''' </summary>
        Public Sub Add(ByVal id As Guid, ByVal obj As IGH_ActiveObject)
            Dim hash As Integer = id.GetHashCode()
            If (m_table.ContainsKey(hash)) Then
                m_table(hash).Add(id, obj)
            Else
                Dim map As New GH_ID_Map(id, obj)
                m_table.Add(hash, map)
            End If
        End Sub
        Public Sub Clear()
            m_table.Clear()
        End Sub
        Public Function Contains(ByVal id As Guid) As Boolean
            Dim hash As Integer = id.GetHashCode()
            If Not m_table.ContainsKey(hash) Then
                Return False
            End If

            Dim map As GH_ID_Map = m_table(hash)
            ' The hash only picks the bucket, so the full Guid must still be compared here.
            For Each iid As Guid In map.m_ids
                If (iid = id) Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Returns the list stored in the table itself, not a copy, or Nothing if the id was never
        ''' registered.
        ''' </summary>
        Public Function Objects(ByVal id As Guid) As List(Of IGH_ActiveObject)
            Dim hash As Integer = id.GetHashCode()
            If (m_table.ContainsKey(hash)) Then
                Dim map As GH_ID_Map = m_table(hash)
                For q As Integer = 0 To map.m_ids.Count - 1
                    If (map.m_ids(q) = id) Then
                        Return map.m_objs(q)
                    End If
                Next
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' An object registered under several ids appears once per id in the result.
        ''' </summary>
        Public Function AllObjects() As List(Of IGH_ActiveObject)
            Dim objs As New List(Of IGH_ActiveObject)(1000)
            For Each map As GH_ID_Map In m_table.Values()
                For Each list As List(Of IGH_ActiveObject) In map.m_objs
                    objs.AddRange(list)
                Next
            Next
            objs.TrimExcess()
            Return objs
        End Function

        ''' <summary>
        ''' m_ids(q) and m_objs(q) belong together, and Add keeps the two lists the same length.
        ''' </summary>
        Private Class GH_ID_Map
            Public m_ids As List(Of Guid)
            Public m_objs As List(Of List(Of IGH_ActiveObject))

            Public Sub New()
                m_ids = New List(Of Guid)
                m_objs = New List(Of List(Of IGH_ActiveObject))
            End Sub
            Public Sub New(ByVal id As Guid)
                m_ids = New List(Of Guid)
                m_objs = New List(Of List(Of IGH_ActiveObject))
                m_ids.Add(id)
            End Sub
            Public Sub New(ByVal id As Guid, ByVal obj As IGH_ActiveObject)
                m_ids = New List(Of Guid)
                m_objs = New List(Of List(Of IGH_ActiveObject))
                m_ids.Add(id)

                Dim l As New List(Of IGH_ActiveObject)(1)
                l.Add(obj)
                m_objs.Add(l)
            End Sub
            Public Sub New(ByVal id As Guid, ByVal objs As IEnumerable(Of IGH_ActiveObject))
                m_ids = New List(Of Guid)
                m_objs = New List(Of List(Of IGH_ActiveObject))
                m_ids.Add(id)

                Dim l As New List(Of IGH_ActiveObject)
                l.AddRange(objs)
                m_objs.Add(l)
            End Sub
            ''' <summary>
            ''' A known id gets the object appended unless the object is already in its list. A new
            ''' id gets a fresh one-item list.
            ''' </summary>
            Public Sub Add(ByVal id As Guid, ByVal obj As IGH_ActiveObject)
                For q As Integer = 0 To m_ids.Count - 1
                    If m_ids(q) = id Then
                        If m_objs(q).Contains(obj) Then Return
                        m_objs(q).Add(obj)
                        Return
                    End If
                Next

                Dim l As New List(Of IGH_ActiveObject)(1)
                l.Add(obj)
                m_ids.Add(id)
                m_objs.Add(l)
            End Sub
        End Class
    End Class

    Public Class GH_EventServer

#Region "Members"

        Private m_enabled As Boolean = False
        ''' <summary>
        ''' The document whose objects are expired and whose solution is restarted.
        ''' </summary>
        Private m_document As GH_Document
        ''' <summary>
        ''' Set when at least one object was expired and a new solution is still owed.
        ''' </summary>
        Private m_update As Boolean = False
        Private m_id_table As New GH_ID_Table
        ''' <summary>
        ''' Id of the most recently deleted Rhino object, used to recognise the add that follows it.
        ''' </summary>
        Private m_rem_id As Guid = Guid.Empty

#End Region

#Region "Constructor"

        Public Sub New(ByVal owner As GH_Document)
            m_document = owner
        End Sub

#End Region

#Region "Add/Remove Handlers"

        Private Sub AddHandlers()
            AddHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
            AddHandler Command.UndoRedo, AddressOf OnUndoRedo

            AddHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
            AddHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
            AddHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
        End Sub
        Private Sub RemoveHandlers()
            RemoveHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
            RemoveHandler Command.UndoRedo, AddressOf OnUndoRedo

            RemoveHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
            RemoveHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
            RemoveHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The setter only acts on a real change, so setting the same value twice never subscribes
        ''' the handlers twice.
        ''' </summary>
        Public Property Enabled() As Boolean
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                If (m_enabled = value) Then Return

                m_enabled = value
                If (m_enabled) Then
                    AddHandlers()
                Else
                    RemoveHandlers()
                End If
            End Set
        End Property

#End Region

#Region "Event Handlers"

        Private Sub OnEndOpenDocument(ByVal sender As Object, ByVal e As DocumentOpenEventArgs)
            ' Documents opened as references are ignored.
            If e.Reference Then Return
            ExpireAllObjects()
            ' Forced true so the open always recomputes, even when the table is empty.
            m_update = True
            Recompute()
        End Sub
        Private Sub OnUndoRedo(ByVal sender As Object, ByVal e As UndoRedoEventArgs)
            ' Waiting for the end of a recording or redo collapses the many object events of one
            ' command into a single solution.
            If e.IsEndRecording OrElse _
                e.IsEndRedo Then
                Recompute()
            End If
        End Sub

        Private Sub OnObjectAdded(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
            ' Example: a referenced object X is replaced. The delete sets m_rem_id to X, expires
            ' the dependants and sets m_update, so the add of X that follows is skipped here. If
            ' the delete expired nothing, m_update may be false, and the add is handled as new
            ' data.
            If m_update AndAlso m_rem_id.Equals(e.ObjectId) Then
                'Just an UnDo/ReDo - don't expire solution.
                m_rem_id = Guid.Empty
            Else
                'Actually new data - expire and update!
                m_rem_id = Guid.Empty
                If (ExpireObjects(e.ObjectId) > 0) Then
                    m_update = True
                End If
            End If
        End Sub
        Private Sub OnObjectDeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
            m_rem_id = e.ObjectId
            If (ExpireObjects(e.ObjectId) > 0) Then
                m_update = True
            End If
        End Sub
        Private Sub OnObjectUndeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
            ' An undelete never pairs with a pending delete, so the remembered id is dropped.
            m_rem_id = Guid.Empty
            If (ExpireObjects(e.ObjectId) > 0) Then
                m_update = True
            End If
        End Sub

#End Region

#Region "Internal Methods"

        ''' <summary>
        ''' Blank-phase objects are skipped. False is passed so that starting the new solution is
        ''' left to Recompute.
        ''' </summary>
        Private Sub ExpireAllObjects()
            Dim objs As List(Of IGH_ActiveObject) = m_id_table.AllObjects()
            If objs Is Nothing Then Return
            Global_Proc.Ping("ExpireAllObjects", 500)
            For Each obj As IGH_ActiveObject In objs
                If obj.Phase = GH_SolutionPhase.Blank Then Continue For
                obj.ExpireSolution(False)
            Next
        End Sub
        ''' <summary>
        ''' Counts only objects actually expired. For example, with three registered objects of
        ''' which one is Blank, it returns 2, and the callers set m_update only when the count is
        ''' above 0.
        ''' </summary>
        Private Function ExpireObjects(ByVal id As Guid) As Integer
            Dim objs As List(Of IGH_ActiveObject) = m_id_table.Objects(id)
            If objs Is Nothing Then Return 0
            If (objs.Count = 0) Then Return 0

            Dim expired As Integer = 0
            For Each obj As IGH_ActiveObject In objs
                If obj.Phase = GH_SolutionPhase.Blank Then Continue For
                obj.ExpireSolution(False)
                expired += 1
            Next
            Return expired
        End Function
        Private Sub Recompute()
            If (Not m_update) Then Return
            ' The flag stays set while the document is disabled, so a later end of undo or redo
            ' retries.
            If (Not m_document.Enabled) Then Return

            m_document.NewSolution(False)
            ' The flag is cleared only after the solution has been requested.
            m_update = False
        End Sub

#End Region


        Public Sub ClearGuidTable()
            m_id_table.Clear()
        End Sub
        ''' <summary>
        ''' Rebuilds the table from scratch. Each active object adds its own ids by receiving the
        ''' table through RegisterRemoteIDs, and other document objects are skipped.
        ''' </summary>
        Public Sub CreateGuidTable()
            ClearGuidTable()
            For Each obj As IGH_DocumentObject In m_document.Objects
                If TypeOf (obj) Is IGH_ActiveObject Then
                    CType(obj, IGH_ActiveObject).RegisterRemoteIDs(m_id_table)
                End If
            Next
        End Sub


    End Class

End Namespace
