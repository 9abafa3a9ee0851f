Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.Plugin
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel
''' <summary>
''' Watches a single file through a FileSystemWatcher and forwards its Changed events to one
''' delegate, optionally marshalled onto a UI thread.
''' </summary>
Public Class EH_FileWatcher
  Implements IDisposable

  Public Delegate Sub FileChanged(ByVal sender As EH_FileWatcher, ByVal filename As String, ByVal change_type As WatcherChangeTypes)

#Region "Constructors"
  ''' <summary>
  ''' A null delegate throws. The watcher covers only the file's own folder, filtered by file name
  ''' and without subfolders, and reacts to size, last-write and creation-time changes. Only the
  ''' Changed event is handled.
  ''' </summary>
  Public Sub New(ByVal file_path As String, ByVal activate As Boolean, ByVal event_delegate As FileChanged)
    If event_delegate Is Nothing Then Throw New ArgumentNullException("event_delegate")
    m_file = file_path
    m_folder = System.IO.Path.GetDirectoryName(file_path)
    m_delegate = event_delegate
    m_active = activate

    m_watcher = New FileSystemWatcher(m_folder, System.IO.Path.GetFileName(file_path))
    m_watcher.EnableRaisingEvents = activate
    m_watcher.IncludeSubdirectories = False
    m_watcher.NotifyFilter = NotifyFilters.Size Or NotifyFilters.LastWrite Or NotifyFilters.CreationTime

    ' Add event handlers.
    AddHandler m_watcher.Changed, AddressOf Watcher_FileChanged
  End Sub
#End Region

#Region "Public interface"
  ''' <summary>
  ''' The flag and the watcher's EnableRaisingEvents are switched together. Setting the same value
  ''' again does nothing.
  ''' </summary>
  Public Property Active() As Boolean
    Get
      Return m_active
    End Get
    Set(ByVal value As Boolean)
      If m_active = value Then Exit Property
      m_active = value
      m_watcher.EnableRaisingEvents = value
    End Set
  End Property

  Public ReadOnly Property Path() As String
    Get
      Return m_file
    End Get
  End Property

  ''' <summary>
  ''' Defaults to True, in which case events are sent through the Grasshopper active window's
  ''' Invoke.
  ''' </summary>
  Public Property RaiseEventsOnGrasshopperUIThread() As Boolean
    Get
      Return m_events_on_grasshopper_thread
    End Get
    Set(ByVal value As Boolean)
      m_events_on_grasshopper_thread = value
    End Set
  End Property

  ''' <summary>
  ''' Each call clears the other target and turns off the Grasshopper-thread mode, so the last call
  ''' wins. Passing Nothing makes the delegate run directly on the watcher thread.
  ''' </summary>
  Public Sub SetCustomUIThread(ByVal owner As Control)
    m_ui_thread_ctrl = Nothing
    m_ui_thread_form = Nothing
    m_events_on_grasshopper_thread = False
    m_ui_thread_ctrl = owner
  End Sub

  Public Sub SetCustomUIThread(ByVal owner As Form)
    m_ui_thread_ctrl = Nothing
    m_ui_thread_form = Nothing
    m_events_on_grasshopper_thread = False
    m_ui_thread_form = owner
  End Sub
#End Region

#Region "Working"
  ''' <summary>
  ''' Runs on a watcher thread. The delegate is read once into a local. Targets are tried in order:
  ''' the Grasshopper window, then the custom control, then the custom form, and otherwise a direct
  ''' call on this thread.
  ''' </summary>
  Private Sub Watcher_FileChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)
    If m_active = False Then Exit Sub
    Dim del As FileChanged = m_delegate
    If del Is Nothing Then Exit Sub

    If m_events_on_grasshopper_thread Then
      ' Control.Invoke blocks until the delegate has finished on the owning thread.
      EH_InstanceServer.ActiveWindow.Invoke(del, Me, e.FullPath, e.ChangeType)
    Else
      If Not m_ui_thread_ctrl Is Nothing Then
        m_ui_thread_ctrl.Invoke(del, Me, e.FullPath, e.ChangeType)
      ElseIf Not m_ui_thread_form Is Nothing Then
        m_ui_thread_form.Invoke(del, Me, e.FullPath, e.ChangeType)
      Else
        del.Invoke(Me, e.FullPath, e.ChangeType)
      End If
    End If
  End Sub
#End Region

#Region "Destruction"
  ''' <summary>
  ''' Repeat calls do nothing. Handler removal and watcher disposal happen only when disposing is
  ''' True.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If m_is_disposed Then Exit Sub
    If disposing Then
      RemoveHandler m_watcher.Changed, AddressOf Watcher_FileChanged
      m_watcher.EnableRaisingEvents = False
      m_watcher.Dispose()
      m_watcher = Nothing
      m_active = False
      m_delegate = Nothing
    End If

    m_is_disposed = True
  End Sub

  Public Sub Dispose() Implements System.IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Public ReadOnly Property IsDisposed() As Boolean
    Get
      Return m_is_disposed
    End Get
  End Property
#End Region

#Region "Fields"
  Protected m_file As String
  Protected m_folder As String
  Protected m_active As Boolean = True
  Protected m_watcher As FileSystemWatcher
  Protected m_events_on_grasshopper_thread As Boolean = True

  Protected m_ui_thread_ctrl As Control = Nothing
  Protected m_ui_thread_form As Form = Nothing

  Protected m_delegate As FileChanged
  Private m_is_disposed As Boolean = False
#End Region

End Class
End Namespace
