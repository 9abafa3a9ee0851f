' Keeps the undo and redo history of an EH_Definition as two stacks of IEH_UndoAction. A record
' enters the undo stack in one of two ways. CreateSimpleRecord pushes a single action. Otherwise
' BeginComplexRecord, AppendToComplexRecord and EndComplexRecord build an EH_ComplexUndoRecord
' step by step in m_newrecord. Only one complex record can be open at a time, and simple records
' are refused while one is open. Every successful push onto the undo stack empties the redo stack.
' The name lists and tree views read both stacks from the top down, so the most recent record
' comes first.
Imports System.Collections.Generic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Undo

Namespace Grasshopper.Kernel.Undo
    Public Class EH_UndoServer

#Region "Vars"
        Protected m_redostack As New Stack(Of IEH_UndoAction)
        Protected m_undostack As New Stack(Of IEH_UndoAction)
        Protected m_doc As EH_Definition
        ''' <summary>
        ''' The MaxRecords setter clamps this limit at zero, so assigning -5 stores 0.
        ''' </summary>
        Protected m_max As Integer = 1000
        ''' <summary>
        ''' This is non-null only between a successful BeginComplexRecord and the next
        ''' EndComplexRecord, and RecordingInProgress reads only this field.
        ''' </summary>
        Protected m_newrecord As EH_ComplexUndoRecord
#End Region

#Region "Constructors"
        Public Sub New(ByVal nOwner As EH_Definition)
            ' A null owner is reported through ASSERT_Util before the owner is stored.
            If (nOwner Is Nothing) Then
                ASSERT_Util.ASSERT(New Guid("{CCC252EA-B210-491e-9529-412BA4EAC497}"), "EH_UndoServer cannot be instantiated with a null reference")
            End If

            m_doc = nOwner
        End Sub
#End Region

#Region "Params"
        Public Property MaxRecords() As Integer
            Get
                Return m_max
            End Get
            Set(ByVal value As Integer)
                m_max = Math.Max(value, 0)
            End Set
        End Property
        Public ReadOnly Property RedoCount() As Integer
            Get
                Return m_redostack.Count
            End Get
        End Property
        Public ReadOnly Property UndoCount() As Integer
            Get
                Return m_undostack.Count
            End Get
        End Property
        Public Function UndoRecordNames() As List(Of String)
            Dim list As New List(Of String)

            If (m_undostack.Count = 0) Then Return list
            ' Stack.ToArray returns items in pop order, so index 0 of the result is the next
            ' record to undo, the same one FirstUndo names.
            Dim undo_array() As IEH_UndoAction = m_undostack.ToArray()

            For Each item As IEH_UndoAction In undo_array
                Dim ur As IEH_UndoAction = item

                list.Add(ur.Name)
            Next
            Return list
        End Function
        Public Function RedoRecordNames() As List(Of String)
            Dim list As New List(Of String)

            If (m_redostack.Count = 0) Then Return list
            Dim redo_array() As IEH_UndoAction = m_redostack.ToArray()

            For Each item As IEH_UndoAction In redo_array
                Dim ur As IEH_UndoAction = item
                list.Add(ur.Name)
            Next
            Return list
        End Function
        Public ReadOnly Property FirstUndo() As String
            Get
                ' Returns Nothing on an empty stack, otherwise the name of the top record without
                ' removing it.
                If (m_undostack.Count = 0) Then Return Nothing
                Return m_undostack.Peek.Name

            End Get
        End Property
        Public ReadOnly Property FirstRedo() As String
            Get
                If (m_redostack.Count = 0) Then Return Nothing
                Return m_redostack.Peek.Name
            End Get
        End Property
#End Region

#Region "Convenience Functions"
        Public Sub PopulateTreeViewUndo(ByVal tvw As TreeView)
            ' The tree is cleared before the checks, so an empty stack leaves an empty tree rather
            ' than stale nodes.
            tvw.Nodes.Clear()
            If (m_undostack Is Nothing) Then Return
            If (m_undostack.Count = 0) Then Return

            Dim undo_array() As IEH_UndoAction = m_undostack.ToArray()

            For Each item As IEH_UndoAction In undo_array

                If (TypeOf (item) Is EH_ComplexUndoRecord) Then
                    Dim ur As EH_ComplexUndoRecord = item
                    ' Complex records use image index 0 for the parent node and 2 for their
                    ' children. The redo tree uses 1 and 3 in the same places.
                    Dim tn As New TreeNode(ur.Name, 0, 0)
                    For Each desc As String In ur.Actions
                        ' Each description in Actions becomes a child node and serves as both key
                        ' and text, so duplicate descriptions give duplicate keys.
                        tn.Nodes.Add(desc, desc, 2, 2)
                    Next
                    tvw.Nodes.Add(tn)
                Else
                    ' Records that are not complex have no child list and show a fixed label
                    ' instead of their Name.
                    Dim tn As New TreeNode("undo", 2, 2)
                    tvw.Nodes.Add(tn)
                End If
            Next
        End Sub

        Public Sub PopulateTreeViewRedo(ByVal tvw As TreeView)
            tvw.Nodes.Clear()
            If (m_redostack Is Nothing) Then Return
            If (m_redostack.Count = 0) Then Return
            Dim redo_array() As IEH_UndoAction = m_redostack.ToArray()

            For Each item As IEH_UndoAction In redo_array
                If (TypeOf (item) Is EH_ComplexUndoRecord) Then
                    Dim ur As EH_ComplexUndoRecord = item
                    Dim tn As New TreeNode(ur.Name, 1, 1)
                    For Each desc As String In ur.Actions
                        tn.Nodes.Add(desc, desc, 3, 3)
                    Next
                    tvw.Nodes.Add(tn)
                Else
                    Dim tn As New TreeNode("redo", 3, 3)
                    tvw.Nodes.Add(tn)
                End If
            Next
        End Sub

        Public Function DisplayRecords() As DialogResult
            Dim ew As New GUI.EH_UndoRecordBrowser()
            ew.LoadUndoRecords(Me)
            GUI.EH_WindowsFormUtil.CenterFormOnScreen(ew, True)
            ' The browser is filled from this server before it is shown modally, and the dialog's
            ' result is passed back to the caller.
            Return ew.ShowDialog()
        End Function

        Public Sub Clear()
            ClearRedo()
            ClearUndo()
        End Sub
        Public Sub ClearRedo()
            m_redostack.Clear()
        End Sub
        Public Sub ClearUndo()
            m_undostack.Clear()
        End Sub
#End Region

#Region "Undo Recording"
        Public ReadOnly Property RecordingInProgress() As Boolean
            Get
                Return (Not m_newrecord Is Nothing)
            End Get
        End Property
        Public Function CreateSimpleRecord(ByVal action As IEH_UndoAction, ByVal name As String) As Boolean
            If (action Is Nothing) Then Return False
            ' The name is written before the recording check, so an action that is then refused
            ' still has its name changed.
            action.Name = name
            Return CreateSimpleRecord(action)
        End Function
        Public Function CreateSimpleRecord(ByVal action As IEH_UndoAction) As Boolean
            If (action Is Nothing) Then Return False
            If (RecordingInProgress) Then
                ASSERT_Util.ASSERT(New Guid("{6F83024D-90FF-4678-B8F9-701108C1E1CD}"), "New simple undo record cannot be created while another is being recorded.")
                Return False
            End If

            ' A new action starts a new branch of history, so the redo stack is cleared right
            ' after the push.
            m_undostack.Push(action)
            ClearRedo()
            m_newrecord = Nothing
            Return True
        End Function

        Public Function BeginComplexRecord(ByVal nName As String) As Boolean
            Return BeginComplexRecord(nName, Nothing)
        End Function
        Public Function BeginComplexRecord(ByVal nName As String, ByVal first_action As IEH_UndoAction) As Boolean
            If (RecordingInProgress) Then
                ASSERT_Util.ASSERT(New Guid("{AF7C6EEF-F868-4e06-AAFE-85D3E3001F8A}"), "New complex undo record cannot start while another is being recorded.")
                Return False
            End If
            ' A null name is stored as an empty string, so Name is never Nothing for records
            ' started here.
            If (nName Is Nothing) Then nName = String.Empty

            m_newrecord = New EH_ComplexUndoRecord
            m_newrecord.Name = nName

            ' Without a first action the record starts empty and needs at least one append before
            ' EndComplexRecord, or it will be discarded.
            If (first_action IsNot Nothing) Then m_newrecord.AddAction(first_action)

            Return True
        End Function

        Public Function AppendToComplexRecord(ByVal next_action As IEH_UndoAction) As Boolean
            If (Not RecordingInProgress) Then
                ASSERT_Util.ASSERT(New Guid("{E4D642AF-4F84-43b2-96EB-789ABB7F1CB1}"), "New actions cannot be appended if there is no active record.")
                Return False
            End If
            ' A null action is refused without an assert, and the record stays open for further
            ' appends.
            If next_action Is Nothing Then Return False

            m_newrecord.AddAction(next_action)
            Return True
        End Function

        Public Function EndComplexRecord() As Boolean
            If (Not RecordingInProgress) Then
                ASSERT_Util.ASSERT(New Guid("{7DE221A3-3C98-4d3b-B3DF-C2083D9D50C0}"), "EndUndoRecord() cannot be called because no record is currently in progress.")
                Return False
            End If
            ' An empty record still ends the recording, because m_newrecord is cleared. Nothing is
            ' pushed, the redo stack is kept and the call returns False.
            If (m_newrecord.Actions.Count = 0) Then
                ASSERT_Util.ASSERT(New Guid("{494EE500-6646-437f-B9DE-2BF431318091}"), "EndUndoRecord() has been called for an empty record.")
                m_newrecord = Nothing
                Return False
            End If

            ' The record is pushed first and m_newrecord cleared after, so RecordingInProgress
            ' turns False only once the record is on the undo stack.
            m_undostack.Push(m_newrecord)
            m_newrecord = Nothing
            ClearRedo()

            Return True
        End Function

#End Region

#Region "Undo / Redo"

        Public Function PerformUndo() As Boolean
            Return False
        End Function

        Public Function PerformRedo() As Boolean
            Return False
        End Function

#End Region
    End Class
End Namespace
