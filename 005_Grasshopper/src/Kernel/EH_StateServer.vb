' Keeps an ordered list of named states that belong to one definition. NewStateFromDocument
' captures the current state from the owner and replaces any state of the same name or adds a new
' one. RestoreState finds a state by name or index and hands each stored string to the matching
' object's LoadState. It counts restored and missing objects, then asks the owner for a new
' solution. Write and Read store the list as a "StateServer" chunk that holds a count and indexed
' "State" chunks.
Imports Grasshopper.GUI
Imports GH_IO.Serialization
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel
Public Class EH_StateServer
    Inherits List( Of EH_State )
    Implements GH_IO.GH_ISerializable

    ''' <summary>
    ''' Set only in the constructor. It is used to capture states, to look up objects by GUID and to
    ''' start a solution.
    ''' </summary>
    Protected m_owner As EH_Definition 


#Region " Constructors "
    Public Sub New(ByVal owner As EH_Definition)
        m_owner = owner
    End Sub
#End Region

    ''' <summary>
    ''' Builds a new list on each call, in list order. Read adds states without checking names, so
    ''' duplicate names can appear here.
    ''' </summary>
    Public ReadOnly Property Names() As Generic.List( Of String ) 
        Get
            Dim stateNames As Generic.List( Of String ) = New Generic.List(Of String)()
            For Each state As EH_State In Me
                stateNames.Add(state.Name)
            Next

            Return stateNames
        End Get
    End Property
    Public ReadOnly Property Owner() As EH_Definition
        Get
            Return m_owner
        End Get
    End Property
    Public Function NewStateFromDocument() As EH_State
        Dim newState As EH_State = New EH_State()
        ' A count of zero or less means nothing was captured. The method then returns Nothing and
        ' leaves the list unchanged.
        If (newState.CreateStateFromDocument(m_owner) <= 0) Then Return Nothing

        For i As Integer = 0 To Me.Count - 1
            ' The comparison is ordinal and case-sensitive, so "Night" and "night" stay separate.
            ' A match is replaced in place and keeps its position.
            If (newState.Name.Equals(Me(i).Name, StringComparison.Ordinal)) Then
                Me(i) = newState
                Return newState
            End If
        Next


        Me.Add(newState)
        Return newState
    End Function
    Public Function RestoreState(ByVal name As String, <Out()> ByRef restored_objects As Integer, <Out()> ByRef missing_objects As Integer) As Boolean
        ' The outputs stay -1 when no state has this name. This tells "not found" apart from a
        ' restore that touched zero objects. The first match wins.
        restored_objects = -1
        missing_objects = -1

        For i As Integer = 0 To Me.Count - 1
            If (Me(i).Name.Equals(name, StringComparison.Ordinal)) Then
                Return RestoreState(i, restored_objects, missing_objects)
            End If
        Next

        Return False
    End Function
    Public Function RestoreState(ByVal index As Integer, <Out()> ByRef restored_objects As Integer, <Out()> ByRef missing_objects As Integer) As Boolean
        ' The index is not checked here, so an out-of-range value throws from the List indexer.
        Dim state As EH_State = Me(index)
        restored_objects = 0
        missing_objects = 0

        For i As Integer = 0 To state.StateCount - 1
            Dim state_data As String
            Dim guid As System.Guid
            Dim obj As Kernel.IEH_DefinitionObject
            Dim saver As Kernel.IEH_StateAwareObject

            guid = state.StateData.Keys(i)
            state_data = state.StateData.Values(i)
            obj = m_owner.FindObject(guid, False)
            If (obj Is Nothing) Then
                missing_objects = missing_objects + 1
                Continue For
            End If
            ' Objects that exist but are not state-aware also count as missing. For example, 5
            ' entries with 1 deleted object and 1 plain object give 3 restored and 2 missing.
            If (TypeOf obj Is Kernel.IEH_StateAwareObject = False) Then
                missing_objects = missing_objects + 1
                Continue For
            End If
            saver = DirectCast(obj, Kernel.IEH_StateAwareObject)
            saver.LoadState(state_data)
            restored_objects = restored_objects + 1
        Next

        ' The solution runs once, after all loads, and runs even when nothing was restored.
        m_owner.NewSolution(False)
        Return True
    End Function

#Region " IO "
    Public Overloads Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ' An empty list writes no chunk, and Read treats a missing chunk as an empty list.
        If (Me.Count = 0) Then Return True
        Dim Chunk As GH_IWriter = writer.CreateChunk("StateServer")
        Chunk.SetInt32("StateCount", Me.Count)
        For i As Integer = 0 To Me.Count - 1
            Dim item As GH_IWriter = Chunk.CreateChunk("State", i)
            Me(i).Write(item)
        Next

        Return True
    End Function
    Public Overloads Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Me.Clear()

        Dim Chunk As GH_IReader = reader.FindChunk("StateServer")
        If (Chunk Is Nothing) Then Return True

        Dim guess_count As Integer = -1
        Chunk.TryGetInt32("StateCount", guess_count)
        ' A count of zero or below gives an empty list.
        If (guess_count <= 0) Then Return True

        For i As Integer = 0 To guess_count - 1
            Dim item As GH_IReader = Chunk.FindChunk("State", i)
            ' Absent or unreadable State chunks are skipped, so fewer states than StateCount may
            ' load.
            If (item Is Nothing) Then Continue For

            Dim state As EH_State = New EH_State()
            If (state.Read(item)) Then Me.Add(state)
        Next

        Return True
    End Function
#End Region

End Class
End Namespace
