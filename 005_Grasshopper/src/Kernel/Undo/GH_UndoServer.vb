' Keeps the undo and redo history of one document as two lists of records, each with its newest
' entry at index 0. A new record goes on the undo list, clears the redo list and is trimmed to
' MaxRecords. Undoing moves a record from undo to redo, and redoing moves it back. Each time, the
' document is told through OnUndoStateChanged and then either recomputes its solution or redraws
' previews, as the record asks. IsUndoing and IsRedoing are raised by the parameterless
' PerformUndo and PerformRedo while a record is being applied.
Option Explicit On
Option Strict On
Imports System.Linq
Imports System.Collections.Generic
Imports System.ComponentModel

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Undo

  Public Class GH_UndoServer
    Implements IGH_DebugDescription

#Region " fields "

    ''' <summary>
    ''' Both stacks keep the newest record at index 0; every insert and pop happens at the front.
    ''' </summary>
    Private ReadOnly _redostack As New List(Of GH_UndoRecord)
    Private ReadOnly _undostack As New List(Of GH_UndoRecord)
    Private ReadOnly _doc As GH_Document
    ''' <summary>
    ''' Default cap of 1000 undo records; nothing here caps the redo stack.
    ''' </summary>
    Private _max As Integer = 1000
    ''' <summary>
    ''' Set only around r.Undo and r.Redo in the parameterless PerformUndo and PerformRedo, and
    ''' reset in Finally even when the record throws.
    ''' </summary>
    Friend IsUndoing As Boolean = False
    Friend IsRedoing As Boolean = False

#End Region

#Region " constructor "

    Public Sub New(ByVal owner As GH_Document)
      ' A null owner is reported through Tracing.Assert before the field is assigned.
      If owner Is Nothing Then
        Tracing.Assert(New Guid("{CCC252EA-B210-491e-9529-412BA4EAC497}"), "GH_UndoServer cannot be instantiated with a null reference")
      End If
      _doc = owner
    End Sub

#End Region

#Region " public properties "

    Public Property MaxRecords As Integer
      Get
        Return _max
      End Get
      Set(ByVal value As Integer)
        ' Negative values are clamped to 0. With 0, every later push trims the undo stack back to
        ' empty, including the record just pushed.
        _max = Math.Max(value, 0)
      End Set
    End Property
    Public ReadOnly Property UndoCount As Integer
      Get
        Return _undostack.Count
      End Get
    End Property
    Public ReadOnly Property RedoCount As Integer
      Get
        Return _redostack.Count
      End Get
    End Property
    Public ReadOnly Property FirstUndoName As String
      Get
        ' Nothing, not an empty string, signals an empty stack; index 0 is the record the next
        ' undo applies.
        If _undostack.Count = 0 Then Return Nothing
        Return _undostack(0).Name
      End Get
    End Property
    Public ReadOnly Property FirstRedoName As String
      Get
        If _redostack.Count = 0 Then Return Nothing
        Return _redostack(0).Name
      End Get
    End Property
    Public ReadOnly Property UndoGuids As List(Of Guid)
      Get
        Dim guids As New List(Of Guid)

        For Each rec As GH_UndoRecord In _undostack
          guids.Add(rec.Guid)
        Next

        Return guids
      End Get
    End Property
    Public ReadOnly Property UndoNames As List(Of String)
      Get
        Dim names As New List(Of String)

        For Each rec As GH_UndoRecord In _undostack
          names.Add(rec.Name)
        Next

        Return names
      End Get
    End Property
    Public ReadOnly Property RedoGuids As List(Of Guid)
      Get
        Dim guids As New List(Of Guid)

        For Each rec As GH_UndoRecord In _redostack
          guids.Add(rec.Guid)
        Next

        Return guids
      End Get
    End Property
    Public ReadOnly Property RedoNames As List(Of String)
      Get
        Dim names As New List(Of String)

        For Each rec As GH_UndoRecord In _redostack
          names.Add(rec.Name)
        Next

        Return names
      End Get
    End Property
    ''' <summary>
    ''' Searches undo first, then redo, returning the first record with a matching Guid or Nothing.
    ''' </summary>
    Friend Function FindRecord(ByVal id As Guid) As GH_UndoRecord
      For u As Integer = 0 To _undostack.Count - 1
        If _undostack(u).Guid = id Then Return _undostack(u)
      Next
      For r As Integer = 0 To _redostack.Count - 1
        If _redostack(r).Guid = id Then Return _redostack(r)
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Returns the live list, not a copy, so changes through it skip the trimming and change
    ''' notifications done in this class.
    ''' </summary>
    Friend ReadOnly Property UndoRecords As List(Of GH_UndoRecord)
      Get
        Return _undostack
      End Get
    End Property
    Friend ReadOnly Property RedoRecords As List(Of GH_UndoRecord)
      Get
        Return _redostack
      End Get
    End Property

    Public Function RemoveRecord(ByVal id As Guid) As Boolean
      ' Removing from the list being enumerated is followed at once by Return, so the enumeration
      ' never continues. Only the first match is removed, and the document is notified with that
      ' record.
      For Each rec As GH_UndoRecord In _undostack
        If rec.Guid = id Then
          _undostack.Remove(rec)
          _doc.OnUndoStateChanged(GH_UndoOperation.RecordRemoved, rec)
          Return True
        End If
      Next
      For Each rec As GH_UndoRecord In _redostack
        If rec.Guid = id Then
          _redostack.Remove(rec)
          _doc.OnUndoStateChanged(GH_UndoOperation.RecordRemoved, rec)
          Return True
        End If
      Next

      Return False
    End Function

    Public Sub Clear()
      ' Redo is cleared before undo; each clear raises its own notification even when the list was
      ' already empty.
      ClearRedo()
      ClearUndo()
    End Sub
    Public Sub ClearRedo()
      _redostack.Clear()
      _doc.OnUndoStateChanged(GH_UndoOperation.ClearRedoStack, Nothing)
    End Sub
    Public Sub ClearUndo()
      _undostack.Clear()
      _doc.OnUndoStateChanged(GH_UndoOperation.ClearUndoStack, Nothing)
    End Sub

    Public Function MergeRecords(ByVal count As Integer) As Boolean

      ' Merging one record or none leaves the stack unchanged and counts as success; asking for
      ' more records than exist fails without change.
      If count <= 1 Then Return True
      If _undostack.Count < count Then Return False

      Dim actions As New List(Of IGH_UndoAction)
      Dim i As Integer = (count - 1)

      ' Actions are gathered from the oldest merged record to the newest, keeping the order they
      ' were performed. Example: with top records C (index 0), B, A and count = 3, the result
      ' holds A's, B's then C's actions under A's name and replaces all three at index 0.
      Do While (i >= 0)
        actions.AddRange(_undostack(i).Actions)
        i = (i - 1)
      Loop

      Dim name As String = _undostack(count - 1).Name
      Dim record As New GH_UndoRecord(name, actions)

      ' The merge raises no change notification.
      _undostack.RemoveRange(0, count)
      _undostack.Insert(0, record)

      Return True
    End Function

    '''<summary>
    '''Pushes a new <paramref name="record"/> on the undo stack.
    '''This will automatically clear the Redo stack.
    '''</summary>
    '''<param name="record">Record to add to the stack.</param>
    Public Sub PushUndoRecord(ByVal record As GH_UndoRecord)
      ' The redo stack is cleared first because a new action leaves the undone records unreachable
      ' in a linear history.
      ClearRedo()
      _undostack.Insert(0, record)
      ' Trimming drops the oldest records from the end: with _max = 1000 and 1001 records, one
      ' record is removed at index 1000.
      If _undostack.Count > _max Then
        _undostack.RemoveRange(_max, _undostack.Count - _max)
      End If
      _doc.OnUndoStateChanged(GH_UndoOperation.RecordAdded, record)
    End Sub

    '''<summary>
    '''Creates a new <see cref="GH_UndoRecord" /> and returns its ID.
    '''</summary>
    '''<param name="name">Name of the new record.</param>
    '''<param name="action">First undo action (optional).</param>
    '''<returns>ID of the record.</returns>
    Public Function PushUndoRecord(ByVal name As String, ByVal action As GH_UndoAction) As Guid
      Dim rec As New GH_UndoRecord(name, action)
      PushUndoRecord(rec)
      Return rec.Guid
    End Function

    '''<summary>
    '''Pops the topmost record from the Undo stack.
    '''This will only remove the record. It will not Undo the action.
    '''</summary>
    Private Function PopUndoRecord() As GH_UndoRecord
      ' Returns Nothing on an empty stack; PerformUndo rejects that case before calling.
      If _undostack.Count = 0 Then Return Nothing

      Dim rec As GH_UndoRecord = _undostack(0)
      _undostack.RemoveAt(0)
      Return rec
    End Function

    '''<summary>
    '''Pushes a new <paramref name="record"/> on the redo stack. This does
    '''not clear the undo stack.
    '''</summary>
    '''<param name="record">Record to add to the stack.</param>
    Private Sub PushRedoRecord(ByVal record As GH_UndoRecord)
      _redostack.Insert(0, record)
    End Sub

    '''<summary>
    '''Pops the topmost record from the Redo stack.
    '''This will only remove the record. It will not Redo the action.
    '''</summary>
    Private Function PopRedoRecord() As GH_UndoRecord
      If _redostack.Count = 0 Then Return Nothing

      Dim rec As GH_UndoRecord = _redostack(0)
      _redostack.RemoveAt(0)
      Return rec
    End Function

    Public Sub PerformUndo()
      If _undostack.Count = 0 Then
        ' An empty stack is an exception here, not a no-op, so callers check UndoCount first.
        Throw New IndexOutOfRangeException("No undo records")
      End If

      Dim r As GH_UndoRecord = PopUndoRecord()
      If r Is Nothing Then
        Throw New NullReferenceException("Undo record is a null reference")
      End If

      ' If r.Undo throws, the record has already been popped and is not pushed onto the redo
      ' stack; the exception propagates and the flag is still reset.
      Try
        IsUndoing = True

        r.Undo(_doc)
        PushRedoRecord(r)
      Finally
        IsUndoing = False
      End Try

      ' Listeners are notified after the stacks are updated, so they already see the record on the
      ' redo stack.
      _doc.OnUndoStateChanged(GH_UndoOperation.Undo, r)

      ' A record that expires the solution triggers a full recompute; one that only expires the
      ' display just redraws previews; a record with neither triggers nothing.
      If (r.ExpiresSolution) Then
        _doc.NewSolution(False)
      ElseIf (r.ExpiresDisplay) Then
        _doc.RedrawPreviews(True)
      End If
    End Sub
    Public Sub PerformRedo()
      If _redostack.Count = 0 Then
        Throw New IndexOutOfRangeException("No redo records")
      End If

      Dim r As GH_UndoRecord = PopRedoRecord()
      If r Is Nothing Then
        Throw New NullReferenceException("Redo record is a null reference")
      End If

      Try
        IsRedoing = True

        r.Redo(_doc)
        ' The record goes back on top of the undo stack directly, leaving the rest of the redo
        ' stack intact and skipping the MaxRecords cap.
        _undostack.Insert(0, r)
      Finally
        IsRedoing = False
      End Try

      _doc.OnUndoStateChanged(GH_UndoOperation.Redo, r)

      If r.ExpiresSolution Then
        _doc.NewSolution(False)
      ElseIf r.ExpiresDisplay Then
        _doc.RedrawPreviews(True)
      End If
    End Sub
    Friend Sub PerformUndo(ByVal id As Guid)
      If _undostack.Count = 0 Then
        Throw New IndexOutOfRangeException("No undo records")
      End If

      Dim rid As Integer = -1
      Dim r As GH_UndoRecord = Nothing

      ' The record can sit anywhere in the undo stack, not only at the top; it is taken out before
      ' its Undo runs.
      For u As Integer = 0 To _undostack.Count - 1
        If _undostack(u).Guid = id Then
          rid = u
          r = _undostack(u)
          _undostack.RemoveAt(u)
          Exit For
        End If
      Next

      ' rid stays -1 when no record carries this Guid.
      If rid < 0 Then Throw New NullReferenceException("Undo record could not be found")

      If r Is Nothing Then Throw New NullReferenceException("Undo record could not be found")

      r.Undo(_doc)
      PushRedoRecord(r)

      _doc.OnUndoStateChanged(GH_UndoOperation.Undo, r)

      If r.ExpiresSolution Then
        _doc.NewSolution(False)
      ElseIf r.ExpiresDisplay Then
        _doc.RedrawPreviews(True)
      End If
    End Sub
    Friend Sub PerformRedo(ByVal id As Guid)
      If _redostack.Count = 0 Then
        Throw New IndexOutOfRangeException("No redo records")
      End If

      Dim rid As Integer = -1
      Dim r As GH_UndoRecord = Nothing

      For u As Integer = 0 To _redostack.Count - 1
        If _redostack(u).Guid = id Then
          rid = u
          r = _redostack(u)
          _redostack.RemoveAt(u)
          Exit For
        End If
      Next

      If rid < 0 Then Throw New NullReferenceException("Redo record could not be found")

      If r Is Nothing Then Throw New NullReferenceException("Redo record could not be found")

      r.Redo(_doc)
      ' PushUndoRecord also clears the whole redo stack, raises RecordAdded before the Redo
      ' notification below and applies the MaxRecords cap.
      PushUndoRecord(r)

      _doc.OnUndoStateChanged(GH_UndoOperation.Redo, r)

      If r.ExpiresSolution Then
        _doc.NewSolution(False)
      ElseIf r.ExpiresDisplay Then
        _doc.RedrawPreviews(True)
      End If
    End Sub

#End Region

#Region "IDebuggerDisplay"

    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Public Sub AppendToDebugLog(ByVal writer As GH_DebugDescriptionWriter) Implements IGH_DebugDescription.AppendToDebugLog
      ' Counts are always written; name lists only when non-empty, joined with ", " in stack
      ' order, newest first.
      writer.CreateBlock("Undo|Redo Server")

      writer.WriteLine("Undo Count: {0}", UndoCount)
      writer.WriteLine("Redo Count: {0}", RedoCount)

      Dim undo As List(Of String) = Me.UndoNames
      If undo.Count > 0 Then
        writer.WriteLine("Undo Names: {0}", String.Join(", ", undo))
      End If

      Dim redo As List(Of String) = Me.RedoNames
      If redo.Count > 0 Then
        writer.WriteLine("Redo Names: {0}", String.Join(", ", redo))
      End If

      writer.CloseBlock()
    End Sub

#End Region
  End Class

End Namespace
