' Watches one file, or the files in one folder that match a filter, and hands each change to a
' single callback after a debounce delay. The factory methods create a FileSystemWatcher,
' subscribe it only to the requested event kinds and route every event into WatcherEvent.
' WatcherEvent keeps one pending event under m_lock: another event for the same file replaces it
' and restarts a one-shot buffer timer, while an event for a different file pushes the old one out
' at once. Report passes events to the delegate that was supplied, and InvokeMethod marshals the
' call onto the document editor, a chosen control or form, or the reporting thread.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' GH_FileWatcher may be used to watch a single file or all files in
  ''' a folder for modifications.
  ''' </summary>
  Public Class GH_FileWatcher
    Implements IDisposable

    ''' <summary>
    ''' Defines a FileWatching event delegate type.
    ''' </summary>
    ''' <param name="filename">Name of file that changed.</param>
    Public Delegate Sub FileChangedSimple(filename As String)

    ''' <summary>
    ''' Defines a FileWatching event delegate type.
    ''' </summary>
    ''' <param name="sender">Sender of this event.</param>
    ''' <param name="filename">Fully qualified file name.</param>
    ''' <param name="change">Type of change.</param>
    Public Delegate Sub FileChanged(sender As GH_FileWatcher, filename As String, change As WatcherChangeTypes)

    ''' <summary>
    ''' 5,000,000 ticks of 100 ns each, so the default delay is 0.5 seconds.
    ''' </summary>
    Private m_buffer As New TimeSpan(5000000L)
    Private m_path As String
    Private m_active As Boolean = True
    Private m_watcher As FileSystemWatcher

    ''' <summary>
    ''' When True, callbacks go through Instances.DocumentEditor and any custom control or form is
    ''' ignored.
    ''' </summary>
    Private m_default_invoke As Boolean = True
    Private m_ui_thread_ctrl As Control = Nothing
    Private m_ui_thread_form As Form = Nothing

    ''' <summary>
    ''' The factory sets exactly one of the two delegates; Report tries m_delegate0 first.
    ''' </summary>
    Private m_delegate0 As FileChangedSimple
    Private m_delegate1 As FileChanged
    ''' <summary>
    ''' The event waiting for its buffer delay to pass, or Nothing; it is read and written only
    ''' under m_lock.
    ''' </summary>
    Private m_lastEventArgs As FileSystemEventArgs
    Private m_lastEventTimer As System.Threading.Timer
    Private m_is_disposed As Boolean = False
    ''' <summary>
    ''' Guards the pending event, the buffer timer and changes to m_active across watcher threads,
    ''' timer threads and callers.
    ''' </summary>
    Private ReadOnly m_lock As New Object()

    ''' <summary>
    ''' Private, so instances only come from the factory methods, which set up the watcher.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Null delegates are rejected here, so the private overload always receives exactly one
    ''' non-null delegate.
    ''' </summary>
    Public Shared Function CreateFileWatcher(filePath As String, events As GH_FileWatcherEvents, [delegate] As FileChangedSimple) As GH_FileWatcher
      If (Not [delegate] Is Nothing) Then Return CreateFileWatcher(filePath, events, [delegate], Nothing)
      Throw New ArgumentNullException("delegate")
    End Function

    Public Shared Function CreateFileWatcher(filePath As String, events As GH_FileWatcherEvents, [delegate] As FileChanged) As GH_FileWatcher
      If (Not [delegate] Is Nothing) Then Return CreateFileWatcher(filePath, events, Nothing, [delegate])
      Throw New ArgumentNullException("delegate")
    End Function

    Private Shared Function CreateFileWatcher(filePath As String, events As GH_FileWatcherEvents, delegate0 As FileChangedSimple, delegate1 As FileChanged) As GH_FileWatcher
      If (filePath Is Nothing) Then Throw (New ArgumentNullException("filePath"))
      If filePath.Length = 0 Then Throw (New ArgumentNullException("filePath"))

      'Get the file system watcher up and running.
      Dim rc As New GH_FileWatcher
      rc.m_path = filePath
      ' For "C:\data\a.txt" the filter becomes "a.txt" and the folder becomes "C:\data\" once the
      ' separator is appended, so the watcher sees only that file name in that folder.
      Dim filter As String = System.IO.Path.GetFileName(filePath)
      Dim folder As String = System.IO.Path.GetDirectoryName(filePath)
      If (Not folder.EndsWith(System.IO.Path.DirectorySeparatorChar)) Then
        folder &= System.IO.Path.DirectorySeparatorChar
      End If
      rc.m_delegate0 = delegate0
      rc.m_delegate1 = delegate1
      rc.m_active = True

      rc.m_watcher = New FileSystemWatcher(folder, filter)
      rc.m_watcher.EnableRaisingEvents = True
      rc.m_watcher.IncludeSubdirectories = False
      ' Unlike the folder watcher, attribute and security changes also count as changes for a
      ' single file.
      rc.m_watcher.NotifyFilter = System.IO.NotifyFilters.FileName Or _
        System.IO.NotifyFilters.Attributes Or _
        System.IO.NotifyFilters.Size Or _
        System.IO.NotifyFilters.LastWrite Or _
        System.IO.NotifyFilters.CreationTime Or _
        System.IO.NotifyFilters.Security

      ' Each requested flag subscribes the same handler on its own; the kind of change travels in
      ' the event arguments.
      If ((events And GH_FileWatcherEvents.Changed) = GH_FileWatcherEvents.Changed) Then
        AddHandler rc.m_watcher.Changed, AddressOf rc.WatcherEvent
      End If
      If ((events And GH_FileWatcherEvents.Created) = GH_FileWatcherEvents.Created) Then
        AddHandler rc.m_watcher.Created, AddressOf rc.WatcherEvent
      End If
      If ((events And GH_FileWatcherEvents.Renamed) = GH_FileWatcherEvents.Renamed) Then
        AddHandler rc.m_watcher.Renamed, AddressOf rc.WatcherEvent
      End If
      If ((events And GH_FileWatcherEvents.Deleted) = GH_FileWatcherEvents.Deleted) Then
        AddHandler rc.m_watcher.Deleted, AddressOf rc.WatcherEvent
      End If

      Return rc
    End Function

    Public Shared Function CreateDirectoryWatcher(folderPath As String, filter As String, events As GH_FileWatcherEvents, [delegate] As FileChangedSimple) As GH_FileWatcher
      If (Not [delegate] Is Nothing) Then Return CreateDirectoryWatcher(folderPath, filter, events, [delegate], Nothing)
      Throw New ArgumentNullException("delegate")
    End Function

    Public Shared Function CreateDirectoryWatcher(folderPath As String, filter As String, events As GH_FileWatcherEvents, [delegate] As FileChanged) As GH_FileWatcher
      If (Not [delegate] Is Nothing) Then Return CreateDirectoryWatcher(folderPath, filter, events, Nothing, [delegate])
      Throw New ArgumentNullException("delegate")
    End Function

    Private Shared Function CreateDirectoryWatcher(folderPath As String, filter As String, events As GH_FileWatcherEvents, delegate0 As FileChangedSimple, delegate1 As FileChanged) As GH_FileWatcher
      If (folderPath Is Nothing) Then Throw (New ArgumentNullException("folderPath"))
      If folderPath.Length = 0 Then Throw (New ArgumentNullException("folderPath"))
      ' An empty or missing filter becomes "*", which watches every file directly in the folder;
      ' subfolders are excluded below.
      If String.IsNullOrEmpty(filter) Then filter = "*"

      'Get the file system watcher up and running.
      Dim rc As New GH_FileWatcher
      rc.m_path = folderPath
      rc.m_delegate0 = delegate0
      rc.m_delegate1 = delegate1
      rc.m_active = True

      rc.m_watcher = New FileSystemWatcher(folderPath, filter)
      rc.m_watcher.EnableRaisingEvents = True
      rc.m_watcher.IncludeSubdirectories = False
      rc.m_watcher.NotifyFilter = System.IO.NotifyFilters.FileName Or _
        System.IO.NotifyFilters.Size Or _
        System.IO.NotifyFilters.LastWrite Or _
        System.IO.NotifyFilters.CreationTime

      If ((events And GH_FileWatcherEvents.Changed) = GH_FileWatcherEvents.Changed) Then
        AddHandler rc.m_watcher.Changed, AddressOf rc.WatcherEvent
      End If
      If ((events And GH_FileWatcherEvents.Created) = GH_FileWatcherEvents.Created) Then
        AddHandler rc.m_watcher.Created, AddressOf rc.WatcherEvent
      End If
      If ((events And GH_FileWatcherEvents.Renamed) = GH_FileWatcherEvents.Renamed) Then
        AddHandler rc.m_watcher.Renamed, AddressOf rc.WatcherEvent
      End If
      If ((events And GH_FileWatcherEvents.Deleted) = GH_FileWatcherEvents.Deleted) Then
        AddHandler rc.m_watcher.Deleted, AddressOf rc.WatcherEvent
      End If

      Return rc
    End Function

    Public Property Active As Boolean
      Get
        Return m_active
      End Get
      Set(value As Boolean)
        SyncLock m_lock
          If (m_active = value) Then Return
          m_active = value
          ' Turning the watcher's event raising off stops new events from arriving while inactive.
          m_watcher.EnableRaisingEvents = value
          ' A pending event is held while inactive and its buffer timer restarts on reactivation.
          If (value) Then
            If (Not m_lastEventArgs Is Nothing) Then CreateBufferTimer()
          Else
            DestroyBufferTimer()
          End If
        End SyncLock
      End Set
    End Property
    Public ReadOnly Property Path As String
      Get
        Return m_path
      End Get
    End Property
    Public Property Buffer As TimeSpan
      Get
        Return m_buffer
      End Get
      Set(value As TimeSpan)
        ' Negative spans clamp to zero, which WatcherEvent treats as reporting at once; a new
        ' value affects only timers started afterwards.
        If (value.Ticks < 0L) Then
          m_buffer = TimeSpan.Zero
        Else
          m_buffer = value
        End If
      End Set
    End Property

    Public Property InvokeOnDefaultThread As Boolean
      Get
        Return m_default_invoke
      End Get
      Set(value As Boolean)
        ' Setting True after SetCustomUIThread leaves the stored control or form in place but
        ' unused.
        m_default_invoke = value
      End Set
    End Property
    Public Sub SetCustomUIThread(target As Control)
      ' Both targets are cleared so at most one is kept; a Nothing target makes callbacks run on
      ' whichever thread reports the event.
      m_ui_thread_ctrl = Nothing
      m_ui_thread_form = Nothing
      m_default_invoke = False
      m_ui_thread_ctrl = target
    End Sub

    Public Sub SetCustomUIThread(target As Form)
      m_ui_thread_ctrl = Nothing
      m_ui_thread_form = Nothing
      m_default_invoke = False
      m_ui_thread_form = target
    End Sub

    Private Sub WatcherEvent(sender As Object, e As FileSystemEventArgs)
      ' Events to report are collected under the lock and reported after it is released, so a
      ' callback that blocks on the UI thread never holds m_lock.
      Dim flushed As FileSystemEventArgs = Nothing
      Dim immediate As FileSystemEventArgs = Nothing
      SyncLock m_lock
        'Kill the buffer timer.
        DestroyBufferTimer()

        ' An event that arrives while inactive is discarded, and any earlier pending event is left
        ' in place.
        If (Not m_active) Then Return
        ' With the 0.5 s default and events A, A, B: the first A becomes pending, the second
        ' replaces it and restarts the timer, then B reports A at once and becomes pending itself,
        ' and B is reported 0.5 s after the last event.
        If (Not m_lastEventArgs Is Nothing) Then
          'There's an event pending, check if it's a different file.
          If (m_lastEventArgs.FullPath.Equals(e.FullPath, StringComparison.OrdinalIgnoreCase)) Then
            'Just cache the new event.
            m_lastEventArgs = e
            'Restart the buffer timer.
            CreateBufferTimer()
            Return
          Else
            'We're changing files, process the old one immediately.
            flushed = m_lastEventArgs
            m_lastEventArgs = Nothing
          End If
        End If

        ' With a zero buffer nothing is held back; a flushed event, if there is one, is still
        ' reported before this one.
        If (Buffer.Ticks = 0L) Then
          'React immediately.
          immediate = e
          m_lastEventArgs = Nothing
        Else
          'Delay a little.
          m_lastEventArgs = e
          CreateBufferTimer()
        End If
      End SyncLock

      Report(flushed)
      Report(immediate)
    End Sub

    ''' <summary>
    ''' Hands an event on to whichever callback was given, if any.
    ''' </summary>
    Private Sub Report(args As FileSystemEventArgs)
      If (args Is Nothing) Then Return
      ' The simple delegate gets only the full path, which is the new name for a rename; the other
      ' delegate also gets this watcher and the kind of change.
      If (Not m_delegate0 Is Nothing) Then
        InvokeMethod(m_delegate0, New Object() {args.FullPath})
      ElseIf (Not m_delegate1 Is Nothing) Then
        InvokeMethod(m_delegate1, New Object() {Me, args.FullPath, args.ChangeType})
      End If
    End Sub

    Private Sub DestroyBufferTimer()
      If (Not m_lastEventTimer Is Nothing) Then
        Try
          ' -1 is Timeout.Infinite for both due time and period, which stops further callbacks
          ' before disposal; failures during teardown are swallowed. Every caller already holds
          ' m_lock.
          m_lastEventTimer.Change(-1I, -1I)
          m_lastEventTimer.Dispose()
        Catch ex As Exception
        End Try
        m_lastEventTimer = Nothing
      End If
    End Sub

    Private Sub CreateBufferTimer()
      ' Replacing the timer rather than adding another keeps at most one buffer timer alive.
      DestroyBufferTimer()

      m_lastEventTimer = New System.Threading.Timer(AddressOf BufferTimerCallback)
      ' The due time is Buffer; the period of -10,000 ticks is -1 ms, which is Timeout.Infinite,
      ' so the timer fires once.
      m_lastEventTimer.Change(Buffer, New System.TimeSpan(-10000))
    End Sub

    Private Sub BufferTimerCallback(state As Object)
      Dim args As FileSystemEventArgs
      SyncLock m_lock
        ' This runs on a thread-pool thread; the spent timer is torn down under the lock before
        ' the event is taken.
        DestroyBufferTimer()
        ' If the watcher was deactivated meanwhile, the pending event is kept for the Active
        ' setter to reschedule.
        If (Not m_active) Then Return
        args = m_lastEventArgs
        ' Clearing the pending event before reporting it stops it from being reported twice.
        m_lastEventArgs = Nothing
      End SyncLock

      Report(args)
    End Sub

    Private Sub InvokeMethod(method As [Delegate], arguments As Object())
      Try
        ' Control.Invoke blocks the reporting thread until the UI thread runs the callback; any
        ' exception, including one thrown by the callback, is swallowed below.
        If (m_default_invoke) Then
          ' If there is no document editor, or it has been disposed, the event is dropped.
          If (Instances.DocumentEditor Is Nothing) Then Return
          If (Instances.DocumentEditor.IsDisposed) Then Return
          Instances.DocumentEditor.Invoke(method, arguments)
        ElseIf (Not m_ui_thread_ctrl Is Nothing) Then
          m_ui_thread_ctrl.Invoke(method, arguments)
        ElseIf (Not m_ui_thread_form Is Nothing) Then
          m_ui_thread_form.Invoke(method, arguments)
        Else
          method.DynamicInvoke(arguments)
        End If
      Catch ex As Exception
      End Try
    End Sub


    Public ReadOnly Property IsDisposed As Boolean
      Get
        Return m_is_disposed
      End Get
    End Property

    Protected Overridable Sub Dispose(disposing As Boolean)
      ' Cleanup runs only once; the flag is set even when disposing is False, so a later Dispose
      ' call does nothing.
      If (Not m_is_disposed) Then
        If (disposing) Then
          ' Handlers come off before the watcher is disposed, and the timer and pending event are
          ' cleared under the lock so no buffer timer remains to report them.
          RemoveHandler m_watcher.Changed, AddressOf WatcherEvent
          RemoveHandler m_watcher.Created, AddressOf WatcherEvent
          RemoveHandler m_watcher.Renamed, AddressOf WatcherEvent
          RemoveHandler m_watcher.Deleted, AddressOf WatcherEvent
          m_watcher.EnableRaisingEvents = False
          m_watcher.Dispose()
          m_watcher = Nothing
          SyncLock m_lock
            DestroyBufferTimer()
            m_lastEventArgs = Nothing
            m_active = False
          End SyncLock
          ' Dropping the delegates releases the callback targets this watcher held.
          m_delegate0 = Nothing
          m_delegate1 = Nothing
        End If
      End If
      m_is_disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
  End Class
End Namespace
