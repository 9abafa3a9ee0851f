' Base machinery for undo: an exception for failed actions, an abstract action that enforces
' alternating Undo and Redo and persists its state, two specializations, and a record that groups
' actions under one name. One specialization resolves its target object by id; the other keeps a
' binary snapshot. GH_UndoRecord drives its actions, undoing them last-first and redoing them
' first-last, while each action's own state flag rejects out-of-order calls. Subclasses implement
' Internal_Undo and Internal_Redo, or Object_Undo and Object_Redo, and leave the state flag to the
' base class.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Undo
    ''' <summary>
    ''' Represents the error that occurs during undo or redo of an action
    ''' </summary>
    Public Class GH_UndoException : Inherits Exception

        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_UndoException">GH_UndoException</see> class.
        ''' </summary>
        ''' <param name="message">The message that describes the error.</param>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_UndoException">GH_UndoException</see> class.
        ''' </summary>
        ''' <param name="message">The message that describes the error.</param>
        ''' <param name="args">An object array that contains zero or more objects to format.</param>
        Public Sub New(ByVal message As String, ByVal ParamArray args() As Object)
            ' Formats message with args through String.Format, so any braces in the message must
            ' follow its placeholder rules.
            MyBase.New(String.Format(message, args))
        End Sub

    End Class

    ''' <summary>
    ''' Base for all undo actions. m_state names the operation allowed next: a new action starts in
    ''' undo, Undo moves it to redo, and Redo moves it back.
    ''' </summary>
    Public MustInherit Class GH_UndoAction
        Implements IGH_UndoAction

#Region " Members "
        Private m_state As GH_UndoState = GH_UndoState.undo
#End Region

#Region " Properties "
        ''' <summary>
        ''' Gets the current state of this action
        ''' </summary>
        Public ReadOnly Property State() As GH_UndoState Implements IGH_UndoAction.State
            Get
                Return Me.m_state
            End Get
        End Property

        ''' <summary>
        ''' Defaults to False; subclasses return True to make the enclosing record report that a
        ''' redraw or recomputation is needed.
        ''' </summary>
        Public Overridable ReadOnly Property ExpiresDisplay() As Boolean Implements IGH_UndoAction.ExpiresDisplay
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property ExpiresSolution() As Boolean Implements IGH_UndoAction.ExpiresSolution
            Get
                Return False
            End Get
        End Property
#End Region

#Region " Methods "
        Protected Sub New()
        End Sub
#End Region

#Region " Undo and Redo "

        Protected MustOverride Sub Internal_Undo(ByVal doc As GH_Document)
        Protected MustOverride Sub Internal_Redo(ByVal doc As GH_Document)


        Public Sub Undo(ByVal doc As GH_Document) Implements IGH_UndoAction.Undo
            ' The flag is checked and flipped before Internal_Undo runs, so it has already changed
            ' if Internal_Undo throws. Calling Undo twice in a row throws a GH_UndoException.
            If Me.m_state = GH_UndoState.redo Then Throw New GH_UndoException("Conflicting Undo state.")
            Me.m_state = GH_UndoState.redo
            Me.Internal_Undo(doc)
        End Sub
        Public Sub Redo(ByVal doc As GH_Document) Implements IGH_UndoAction.Redo
            ' Same guard as Undo in reverse: Redo is accepted only after an Undo.
            If Me.m_state = GH_UndoState.undo Then Throw New GH_UndoException("Conflicting Redo state.")
            Me.m_state = GH_UndoState.undo
            Me.Internal_Redo(doc)
        End Sub

#End Region

#Region " Serialization "
        ''' <summary>
        ''' Writes this undo action to a data stream.
        ''' </summary>
        ''' <param name="writer">GH_Writer to write to.</param>
        Public Overridable Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write

            ' The state is stored under __state as 0 for undo and 1 for redo; Read accepts only
            ' these two values and throws on any other.
            Select Case Me.m_state
                Case GH_UndoState.undo
                    writer.SetInt32("__state", 0)
                    Exit Select
                Case GH_UndoState.redo
                    writer.SetInt32("__state", 1)
                Case Else
                    Throw New Exception("Unknown Undo State flag")
            End Select
            Return True

        End Function

        ''' <summary>
        ''' Reads this undo action from a data stream.
        ''' </summary>
        ''' <param name="reader">GH_Reader to read from.</param>
        Public Overridable Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read

            Dim state As Integer = reader.GetInt32("__state")
            Select Case state
                Case 0
                    m_state = GH_UndoState.undo
                Case 1
                    m_state = GH_UndoState.redo
                Case Else
                    Throw New Exception("Invalid Undo State flag")
            End Select
            Return True

        End Function

#End Region

    End Class

    ''' <summary>
    ''' Base for actions on a single object. Only its InstanceGuid is stored, and the object is
    ''' looked up in the document on every Undo and Redo; a NullReferenceException is thrown when it
    ''' is absent.
    ''' </summary>
    Public MustInherit Class GH_ObjectUndoAction
        Inherits GH_UndoAction

        Private m_object_id As Guid

        Protected Sub New(ByVal object_id As Guid)
            Me.m_object_id = object_id
        End Sub

        Protected MustOverride Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
        Protected MustOverride Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)

        Protected Overrides Sub Internal_Undo(ByVal doc As GH_Document)
            Dim obj As IGH_DocumentObject = doc.FindObject(Me.m_object_id, False)
            If obj Is Nothing Then Throw New NullReferenceException("Undo target object could not be found")
            Me.Object_Undo(doc, obj)
        End Sub

        Protected Overrides Sub Internal_Redo(ByVal doc As GH_Document)
            Dim obj As IGH_DocumentObject = doc.FindObject(Me.m_object_id, False)
            If obj Is Nothing Then Throw New NullReferenceException("Redo target object could not be found")
            Me.Object_Redo(doc, obj)
        End Sub

    End Class

    ''' <summary>
    ''' Base for actions that keep a binary GH_LooseChunk snapshot in m_data. Subclasses may also
    ''' assign m_data directly.
    ''' </summary>
    Public MustInherit Class GH_ArchivedUndoAction
        Inherits GH_UndoAction

        Protected m_data As Byte()

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub Deserialize(ByVal obj As GH_IO.GH_ISerializable)
            If obj Is Nothing Then Throw New ArgumentNullException("obj")
            ' Both a missing and an empty byte array are rejected, so Deserialize needs an earlier
            ' Serialize, or a Read that supplied data.
            If m_data Is Nothing Then Throw New NullReferenceException("Undo Data does not exist")
            If m_data.Length = 0 Then Throw New NullReferenceException("Undo Data does not exist")

            Dim chunk As New GH_LooseChunk("data")
            chunk.Deserialize_Binary(m_data)
            obj.Read(chunk)
        End Sub

        Protected Sub Serialize(ByVal obj As GH_IO.GH_ISerializable)
            If obj Is Nothing Then Throw New ArgumentNullException("obj")
            m_data = SerializeToByteArray(obj)
        End Sub
        ''' <summary>
        ''' Returns the bytes without touching m_data, so a caller can snapshot the current state
        ''' and assign it later, as GH_GenericObjectAction does in its Finally block.
        ''' </summary>
        Protected Function SerializeToByteArray(ByVal obj As GH_IO.GH_ISerializable) As Byte()
            If obj Is Nothing Then Throw New ArgumentNullException("obj")

            Dim chunk As New GH_LooseChunk("data")
            ' A Write that returns False becomes a GH_UndoException instead of producing an
            ' incomplete chunk.
            If Not obj.Write(chunk) Then Throw New GH_UndoException("Object failed to serialize itself")
            Return chunk.Serialize_Binary
        End Function

        ''' <summary>
        ''' The data is written before the base state, and Read consumes them in the same order.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            writer.SetByteArray("__data", m_data)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            m_data = reader.GetByteArray("__data")
            Return MyBase.Read(reader)
        End Function

    End Class

    ''' <summary>
    ''' Groups the actions of one user step under a name, with its own id, creation time and undo
    ''' state.
    ''' </summary>
    Public Class GH_UndoRecord

#Region " Members "
        Private m_name As String = String.Empty
        ''' <summary>
        ''' Each record gets a fresh Guid and the current time when it is constructed; ResetTime can
        ''' renew the time later.
        ''' </summary>
        Private m_guid As Guid = Guid.NewGuid()
        Private m_time As DateTime = DateTime.Now
        Private m_state As GH_UndoState
        Private m_actions As List(Of IGH_UndoAction)
#End Region

#Region " Constructors "
        Public Sub New()
            Me.m_name = "undo"
            Me.m_state = GH_UndoState.undo
            Me.m_actions = New List(Of IGH_UndoAction)
        End Sub
        Public Sub New(ByVal name As String)
            Me.m_name = name
            Me.m_state = GH_UndoState.undo
            Me.m_actions = New List(Of IGH_UndoAction)
        End Sub
        Public Sub New(ByVal name As String, ByVal action As IGH_UndoAction)
            Me.m_name = name
            Me.m_state = GH_UndoState.undo
            Me.m_actions = New List(Of IGH_UndoAction)(1)
            Me.m_actions.Add(action)
        End Sub
        ''' <summary>
        ''' A Nothing array gives a record with no actions instead of failing; the IEnumerable
        ''' overload behaves the same way.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal ParamArray actions() As IGH_UndoAction)
            Me.m_name = name
            Me.m_state = GH_UndoState.undo
            Me.m_actions = New List(Of IGH_UndoAction)
            If actions IsNot Nothing Then Me.m_actions.AddRange(actions)
        End Sub
        Public Sub New(ByVal name As String, ByVal actions As IEnumerable(Of IGH_UndoAction))
            Me.m_name = name
            Me.m_state = GH_UndoState.undo
            Me.m_actions = New List(Of IGH_UndoAction)
            If actions IsNot Nothing Then Me.m_actions.AddRange(actions)
        End Sub
#End Region

#Region " Properties "
        Public Property Name() As String
            Get
                Return Me.m_name
            End Get
            Set(ByVal value As String)
                Me.m_name = value
            End Set
        End Property
        Public ReadOnly Property Guid() As Guid
            Get
                Return Me.m_guid
            End Get
        End Property
        Public ReadOnly Property Time() As DateTime
            Get
                Return Me.m_time
            End Get
        End Property
        Public ReadOnly Property State() As GH_UndoState
            Get
                Return Me.m_state
            End Get
        End Property

        Public ReadOnly Property ActionCount() As Integer
            Get
                Return Me.m_actions.Count
            End Get
        End Property
        ''' <summary>
        ''' Returns True as soon as any action reports it; an empty record reports False for both
        ''' properties.
        ''' </summary>
        Public ReadOnly Property ExpiresDisplay() As Boolean
            Get
                For Each action As IGH_UndoAction In m_actions
                    If action.ExpiresDisplay Then Return True
                Next
                Return False
            End Get
        End Property
        Public ReadOnly Property ExpiresSolution() As Boolean
            Get
                For Each action As IGH_UndoAction In m_actions
                    If action.ExpiresSolution Then Return True
                Next
                Return False
            End Get
        End Property

        Friend Sub ResetTime()
            Me.m_time = DateTime.Now
        End Sub
#End Region

#Region " Methods "
        ''' <summary>
        ''' Returns the live list, so changes made through it alter the record directly.
        ''' </summary>
        Public ReadOnly Property Actions() As IList(Of IGH_UndoAction)
            Get
                Return Me.m_actions
            End Get
        End Property

        Public Sub AddAction(ByVal action As IGH_UndoAction)
            Me.m_actions.Add(action)
        End Sub

        Public Sub Undo(ByVal doc As GH_Document)
            ' The record's flag is kept separately from each action's flag. It flips before any
            ' action runs, so if one action throws, the remaining actions are skipped while the
            ' record is already in redo.
            If Me.m_state = GH_UndoState.redo Then Throw New GH_UndoException("Conflicting Undo state.")
            Me.m_state = GH_UndoState.redo
            ' Actions are undone last to first, so each one meets the document as it was right
            ' after it was recorded. Example: actions A, B, C are undone as C, B, A.
            For i As Integer = m_actions.Count - 1 To 0 Step -1
                Me.m_actions(i).Undo(doc)
            Next
        End Sub
        Public Sub Redo(ByVal doc As GH_Document)
            If Me.m_state = GH_UndoState.undo Then Throw New GH_UndoException("Conflicting Redo state.")
            Me.m_state = GH_UndoState.undo
            ' Redo replays actions in recording order: with A, B, C they run A, B, C.
            For i As Integer = 0 To Me.m_actions.Count - 1
                Me.m_actions(i).Redo(doc)
            Next
        End Sub

#End Region

    End Class

End Namespace
