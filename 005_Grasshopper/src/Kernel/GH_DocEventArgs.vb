Imports System.Collections.Generic

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Base for the arguments of document events.
  ''' </summary>
  Public MustInherit Class GH_DocEventArgs
    Inherits EventArgs
    Private ReadOnly m_document As GH_Document
    Protected Sub New(document As GH_Document)
      m_document = document
    End Sub
    ''' <summary>
    ''' Gets the document that raised the event.
    ''' </summary>
    Public ReadOnly Property Document As GH_Document
      Get
        Return m_document
      End Get
    End Property
  End Class

  Public Class GH_DocContextEventArgs
    Inherits GH_DocEventArgs
    Public Sub New(document As GH_Document)
      MyBase.New(document)
    End Sub
    ''' <summary>
    ''' Context is read from the document each time the property is read, not captured when the
    ''' arguments are built, so a handler sees the document's current context.
    ''' </summary>
    Public ReadOnly Property Context As GH_DocumentContext
      Get
        Return Document.Context
      End Get
    End Property
  End Class

  Public Class GH_DocEnabledEventArgs
    Inherits GH_DocEventArgs
    Public Sub New(document As GH_Document)
      MyBase.New(document)
    End Sub
    ''' <summary>
    ''' Like Context, this reads the document's Enabled state at access time rather than at the
    ''' moment the event was raised.
    ''' </summary>
    Public ReadOnly Property Enabled As Boolean
      Get
        Return Document.Enabled
      End Get
    End Property
  End Class

  Public Class GH_DocModifiedEventArgs
    Inherits GH_DocEventArgs
    Public Sub New(document As GH_Document)
      MyBase.New(document)
    End Sub
    ''' <summary>
    ''' Returns the document's live IsModified flag, so a handler that reads it after further edits
    ''' sees the newer value.
    ''' </summary>
    Public ReadOnly Property Modified As Boolean
      Get
        Return Document.IsModified
      End Get
    End Property
  End Class

  Public Class GH_DocFilePathEventArgs
    Inherits GH_DocEventArgs
    ''' <summary>
    ''' Unlike the live properties above, both paths are captured at construction and never change
    ''' afterwards.
    ''' </summary>
    Private ReadOnly m_old As String
    Private ReadOnly m_new As String
    Public Sub New(document As GH_Document, oldFilePath As String, newFilePath As String)
      MyBase.New(document)
      m_old = oldFilePath
      m_new = newFilePath
    End Sub
    Public ReadOnly Property OldFilePath As String
      Get
        Return m_old
      End Get
    End Property
    Public ReadOnly Property NewFilePath As String
      Get
        Return m_new
      End Get
    End Property
  End Class

  Public Class GH_DocSettingsEventArgs
    Inherits GH_DocEventArgs
    Private ReadOnly m_kind As GH_DocumentSettings
    Public Sub New(document As GH_Document, kind As GH_DocumentSettings)
      MyBase.New(document)
      m_kind = kind
    End Sub
    Public ReadOnly Property Kind As GH_DocumentSettings
      Get
        Return m_kind
      End Get
    End Property
  End Class

  Public Class GH_DocUndoEventArgs
    Inherits GH_DocEventArgs
    ''' <summary>
    ''' The operation and record are stored exactly as passed; no check is made that they belong
    ''' together.
    ''' </summary>
    Private ReadOnly m_operation As GH_UndoOperation
    Private ReadOnly m_record As Undo.GH_UndoRecord
    Public Sub New(document As GH_Document, operation As GH_UndoOperation, record As Undo.GH_UndoRecord)
      MyBase.New(document)
      m_operation = operation
      m_record = record
    End Sub
    Public ReadOnly Property Operation As GH_UndoOperation
      Get
        Return m_operation
      End Get
    End Property
    Public ReadOnly Property Record As Undo.GH_UndoRecord
      Get
        Return m_record
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Arguments for events about objects added to or removed from a document.
  ''' </summary>
  Public Class GH_DocObjectEventArgs
    Inherits GH_DocEventArgs
    ''' <summary>
    ''' This is the event's own list, filled once by the constructor, so later changes to the
    ''' caller's collection do not alter what handlers see.
    ''' </summary>
    Private ReadOnly m_objects As New List(Of IGH_DocumentObject)
    Public Sub New(document As GH_Document, objects As IEnumerable(Of IGH_DocumentObject))
      MyBase.New(document)
      ' A Nothing collection yields an empty list, so ObjectCount is 0 and Objects is an empty
      ' read-only list rather than Nothing.
      If objects IsNot Nothing Then m_objects.AddRange(objects)
    End Sub
    Public ReadOnly Property Objects As IList(Of IGH_DocumentObject)
      Get
        ' The read-only wrapper lets handlers enumerate the objects without adding or removing
        ' any.
        Return m_objects.AsReadOnly()
      End Get
    End Property
    Public ReadOnly Property ObjectCount As Integer
      Get
        Return m_objects.Count
      End Get
    End Property
    Default Public ReadOnly Property [Object](index As Integer) As IGH_DocumentObject
      Get
        ' The index goes straight to the list, so a value outside 0 to ObjectCount - 1 throws
        ' ArgumentOutOfRangeException.
        Return m_objects(index)
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Arguments for the start and end of a solution.
  ''' </summary>
  Public Class GH_SolutionEventArgs
    Inherits GH_DocEventArgs
    Private ReadOnly m_duration As TimeSpan
    ''' <summary>
    ''' Chains to the two-argument constructor with TimeSpan.Zero, matching a solution that has only
    ''' just started.
    ''' </summary>
    Public Sub New(document As GH_Document)
      Me.New(document, TimeSpan.Zero)
    End Sub
    Public Sub New(document As GH_Document, duration As TimeSpan)
      MyBase.New(document)
      m_duration = duration
    End Sub
    ''' <summary>
    ''' Gets how long the solution took; zero when the solution starts.
    ''' </summary>
    Public ReadOnly Property Duration As TimeSpan
      Get
        Return m_duration
      End Get
    End Property
  End Class
End Namespace
