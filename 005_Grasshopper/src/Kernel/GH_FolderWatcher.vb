' Wraps a FileSystemWatcher on one folder and all its subfolders, and passes the full path of each
' created, deleted, renamed or changed file to an optional callback of that kind. Callbacks run
' through Invoke on the document editor form. They run only while Active is True and an editor
' exists that is not disposed. Active switches both the local flag and the watcher's event
' raising. Dispose stops and releases the watcher and clears Active, so later events are dropped.
Imports System.IO

Namespace Grasshopper.Kernel
  Public Class GH_FolderWatcher
    Implements IDisposable

    Private m_folder As String
    Private m_active As Boolean = True


    Private m_watcher As FileSystemWatcher

    Public Delegate Sub FileDelegate(ByVal filename As String)
    Private m_file_created As FileDelegate
    Private m_file_deleted As FileDelegate
    Private m_file_renamed As FileDelegate
    Private m_file_changed As FileDelegate

    Public Sub New(ByVal folder_path As String, ByVal file_filter As String, ByVal activate As Boolean)
      ' The Nothing filter is replaced before it reaches the FileSystemWatcher constructor.
      If (file_filter Is Nothing) Then
        file_filter = String.Empty
      End If

      m_folder = folder_path
      m_active = activate

      m_watcher = New FileSystemWatcher(m_folder, file_filter)
      ' Events flow from the start only when activate is True. Otherwise they wait until Active is
      ' set to True.
      m_watcher.EnableRaisingEvents = activate
      m_watcher.IncludeSubdirectories = True
      AddHandler m_watcher.Created, New FileSystemEventHandler(AddressOf Watcher_FileCreated)
      AddHandler m_watcher.Deleted, New FileSystemEventHandler(AddressOf Watcher_FileDeleted)
      AddHandler m_watcher.Renamed, New RenamedEventHandler(AddressOf Watcher_FileRenamed)
      AddHandler m_watcher.Changed, New FileSystemEventHandler(AddressOf Watcher_FileChanged)
    End Sub

    Public Property FileCreatedDelegate() As FileDelegate
      Get
        Return m_file_created
      End Get
      Set(ByVal value As FileDelegate)
        m_file_created = value
      End Set
    End Property
    Public Property FileDeletedDelegate() As FileDelegate
      Get
        Return m_file_deleted
      End Get
      Set(ByVal value As FileDelegate)
        m_file_deleted = value
      End Set
    End Property
    Public Property FileRenamedDelegate() As FileDelegate
      Get
        Return m_file_renamed
      End Get
      Set(ByVal value As FileDelegate)
        m_file_renamed = value
      End Set
    End Property
    Public Property FileChangedDelegate() As FileDelegate
      Get
        Return m_file_changed
      End Get
      Set(ByVal value As FileDelegate)
        m_file_changed = value
      End Set
    End Property

    Public Property Active() As Boolean
      Get
        Return m_active
      End Get
      Set(ByVal value As Boolean)
        ' The early return keeps the watcher untouched when the state does not change.
        If (m_active = value) Then Return

        m_active = value
        m_watcher.EnableRaisingEvents = value
      End Set
    End Property
    Public ReadOnly Property Folder() As String
      Get
        Return m_folder
      End Get
    End Property


    Private Sub Watcher_FileCreated(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
      Watcher_FileEvent(m_file_created, e.FullPath)
    End Sub
    Private Sub Watcher_FileDeleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
      Watcher_FileEvent(m_file_deleted, e.FullPath)
    End Sub
    ''' <summary>
    ''' Rename events arrive as RenamedEventArgs, a subclass of FileSystemEventArgs. Its FullPath is
    ''' the new name, so callbacks never see the old path.
    ''' </summary>
    Private Sub Watcher_FileRenamed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
      Watcher_FileEvent(m_file_renamed, e.FullPath)
    End Sub
    Private Sub Watcher_FileChanged(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
      Watcher_FileEvent(m_file_changed, e.FullPath)
    End Sub
    ''' <summary>
    ''' FileSystemWatcher raises its events on a worker thread. Editor.Invoke therefore runs dlg on
    ''' the editor form's thread and blocks until it returns. An event is dropped without notice
    ''' when the watcher is inactive, no editor exists, no callback is set, or the editor is
    ''' disposed.
    ''' </summary>
    Private Sub Watcher_FileEvent(ByVal dlg As FileDelegate, ByVal fullpath As String)
      If (Not m_active) Then Return
      If (GH_InstanceServer.DocumentEditor Is Nothing) Then Return

      If (dlg IsNot Nothing) Then
        ' DocumentEditor is read again and checked again, because the earlier test and this read
        ' are separate accesses.
        Dim editor As System.Windows.Forms.Form = GH_InstanceServer.DocumentEditor
        If (editor Is Nothing) Then Return
        If (editor.IsDisposed) Then Return

        editor.Invoke(dlg, New Object() {fullpath})
      End If
    End Sub

    Private m_is_disposed As Boolean = False
    Public ReadOnly Property IsDisposed() As Boolean
      Get
        Return m_is_disposed
      End Get
    End Property
    ''' <summary>
    ''' m_is_disposed is set whether or not disposing is True. A second call therefore skips all
    ''' cleanup, including the Dispose call on an already released watcher.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If Not m_is_disposed Then
        If disposing Then
          RemoveHandler m_watcher.Changed, AddressOf Watcher_FileChanged

          'Disable the watcher
          m_watcher.EnableRaisingEvents = False
          'Dispose off the watcher
          m_watcher.Dispose()
          m_watcher = Nothing
          'Set active to false so we won't do anything either
          m_active = False
          'Set the callbacks to Nothing, just to be really sure
          m_file_created = Nothing
          m_file_deleted = Nothing
        End If

      End If
      m_is_disposed = True
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
      Dispose(True)
      ' With cleanup already done, finalization has nothing left to do for this object.
      GC.SuppressFinalize(Me)
    End Sub
  End Class

End Namespace
