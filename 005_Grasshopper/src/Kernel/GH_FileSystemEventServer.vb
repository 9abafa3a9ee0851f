' Lets any number of owners watch individual fully qualified file paths and receive debounced
' callbacks on a captured synchronization context. AddWatcher creates one FileSystemWatcher per
' registration, and on first use it creates the shared one-shot timer and captures the context.
' Every change, create, delete or rename event funnels into StartEventDelay, which queues the
' upper-cased path and restarts the timer. When the timer fires, delivery is posted to the
' context, where each queued path is matched against the registrations and their callbacks run
' with the registered path. Destroy stops the timer, empties the queue and disposes every watcher.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports System.Timers

Namespace Grasshopper.Kernel

  Public NotInheritable Class GH_FileSystemEventServer

    Private Class WatcherData
      Public m_path As String
      Public m_owner As Object
      Public m_watcher As FileSystemWatcher
      Public m_callback As FileEvent
    End Class

    ''' <summary>
    ''' Changed only by AddWatcher, RemoveWatcher and Destroy; delivery iterates over a copy.
    ''' </summary>
    Private Shared m_watchers As List(Of WatcherData) = New List(Of WatcherData)
    Private Shared m_timer As System.Timers.Timer
    Private Shared m_context As SynchronizationContext
    ''' <summary>
    ''' Pending paths, locked because watcher events arrive on thread-pool threads while delivery
    ''' drains the queue.
    ''' </summary>
    Private Shared m_queue As List(Of String) = New List(Of String)

    Public Delegate Sub FileEvent(path As String)

    Private Sub New()
      ' Do nothing, all members are Shared.
    End Sub

    Public Shared ReadOnly Property AllPaths As IEnumerable(Of String)
      Get
        Dim list As New List(Of String)
        For Each w As WatcherData In m_watchers
          ' List.Contains uses ordinal string equality, so paths that differ only in case are both
          ' listed.
          If (list.Contains(w.m_path)) Then Continue For
          list.Add(w.m_path)
        Next
        Return list
      End Get
    End Property

    Friend Shared Sub Destroy()
      If (m_timer IsNot Nothing) Then
        m_timer.Stop()
        m_timer.Dispose()
        m_timer = Nothing
      End If
      If (m_context IsNot Nothing) Then
        m_context = Nothing
      End If
      SyncLock m_queue
        m_queue.Clear()
      End SyncLock
      For Each wd As WatcherData In m_watchers
        wd.m_watcher.EnableRaisingEvents = False
        wd.m_watcher.Dispose()
      Next
      m_watchers.Clear()
    End Sub

    Public Shared Sub AddWatcher(owner As Object, path As String, callback As FileEvent)

      If (owner Is Nothing) Then Throw New ArgumentNullException("owner")
      If (path Is Nothing) Then Throw New ArgumentNullException("path")
      If (callback Is Nothing) Then Throw New ArgumentNullException("callback")

      ' Relative paths are ignored without error, so no watcher is registered for them.
      If (Not GH_FilePathUtils.IsFullyQualifiedPath(path)) Then Return

      ' The context comes from the first caller that registers; if that caller has none,
      ' TimerElapsed never posts and queued events are not delivered.
      If (m_context Is Nothing) Then m_context = SynchronizationContext.Current
      If (m_timer Is Nothing) Then
        ' A 5 ms timer; with AutoReset False it fires once per Start.
        m_timer = New System.Timers.Timer(5.0)
        m_timer.AutoReset = False
        AddHandler m_timer.Elapsed, AddressOf TimerElapsed
      End If

      Try
        Dim d As String = System.IO.Path.GetDirectoryName(path)
        Dim f As String = System.IO.Path.GetFileName(path)

        ' Watches only the named file within its folder; if construction fails, for example
        ' because the folder does not exist, the exception is caught below and nothing is
        ' registered.
        Dim fw As New FileSystemWatcher(d, f)
        fw.EnableRaisingEvents = True

        fw.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite
        AddHandler fw.Changed, AddressOf FileChanged
        AddHandler fw.Deleted, AddressOf FileDeleted
        AddHandler fw.Created, AddressOf FileCreated
        AddHandler fw.Renamed, AddressOf FileRenamed

        Dim wd As WatcherData = New WatcherData
        wd.m_path = path
        wd.m_owner = owner
        wd.m_watcher = fw
        wd.m_callback = callback

        m_watchers.Add(wd)

      Catch ex As Exception
      End Try

    End Sub

    Public Shared Sub RemoveWatcher(owner As Object)
      ' Walking backwards keeps RemoveAt from shifting entries not yet visited; owners are
      ' compared by reference, and every registration of that owner is removed.
      For i As Int32 = m_watchers.Count - 1 To 0 Step -1
        Dim wd As WatcherData = m_watchers(i)
        If (wd.m_owner IsNot owner) Then Continue For

        wd.m_watcher.EnableRaisingEvents = False
        wd.m_watcher.Dispose()
        m_watchers.RemoveAt(i)
      Next
    End Sub

    Public Shared Sub RemoveWatcher(owner As Object, path As String)
      ' Removes only registrations that match both the owner reference and the path under
      ' GH_FilePathUtils.PathComparer.
      For i As Int32 = m_watchers.Count - 1 To 0 Step -1
        Dim wd As WatcherData = m_watchers(i)
        If ((wd.m_owner IsNot owner) OrElse
            (Not GH_FilePathUtils.PathComparer.Equals(wd.m_path, path))) Then Continue For

        wd.m_watcher.EnableRaisingEvents = False
        wd.m_watcher.Dispose()
        m_watchers.RemoveAt(i)
      Next
    End Sub

    Private Shared Sub FileChanged(sender As Object, e As FileSystemEventArgs)
      StartEventDelay(e.FullPath)
    End Sub

    Private Shared Sub FileDeleted(sender As Object, e As FileSystemEventArgs)
      StartEventDelay(e.FullPath)
    End Sub
    Private Shared Sub FileCreated(sender As Object, e As FileSystemEventArgs)
      StartEventDelay(e.FullPath)
    End Sub
    Private Shared Sub FileRenamed(sender As Object, e As RenamedEventArgs)
      StartEventDelay(e.FullPath)
    End Sub

    Private Shared Sub StartEventDelay(fullpath As String)
      ' Stopping before Start restarts the 5 ms window, so a burst of events produces one delivery
      ' once 5 ms pass with no further event; upper-casing lets case variants share one queue
      ' entry.
      m_timer.Stop()
      fullpath = fullpath.ToUpperInvariant()
      SyncLock m_queue
        If (Not m_queue.Contains(fullpath)) Then m_queue.Add(fullpath)
      End SyncLock
      m_timer.Start()
    End Sub

    Private Shared Sub TimerElapsed(sender As Object, e As EventArgs)
      m_timer.Stop()
      ' Elapsed runs on a thread-pool thread, so Post hands delivery to the captured context
      ' instead of calling callbacks here.
      If (m_context IsNot Nothing) Then m_context.Post(AddressOf TimerElapsed_ThreadSafe, Nothing)
    End Sub

    Private Shared Sub TimerElapsed_ThreadSafe(state As Object)
      Dim q As List(Of String)
      SyncLock m_queue
        ' The queue is copied and cleared under the lock, so events that arrive while callbacks
        ' run start a new batch.
        q = New List(Of String)(m_queue)
        m_queue.Clear()
      End SyncLock

      ' Copying the registrations lets a callback add or remove watchers without breaking the
      ' loop.
      Dim w As List(Of WatcherData) = New List(Of WatcherData)(m_watchers)

      For Each p As String In q
        For Each d As WatcherData In w
          ' Matching relies on PathComparer equating the upper-cased queued path with the path as
          ' registered; every matching registration fires, so registering one path twice gives two
          ' callbacks.
          If (GH_FilePathUtils.PathComparer.Equals(d.m_path, p)) Then d.m_callback(d.m_path)
        Next
      Next
    End Sub

  End Class

End Namespace
