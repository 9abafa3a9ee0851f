' A one-shot delay timer that records the cursor's screen position when started and, once the
' delay passes, raises DelayExpired with that delay and start point. Each Start stops any running
' timer first, so only one countdown is pending at a time. The timer is torn down before the event
' is raised, so handlers may call Start again. The Windows Forms timer ticks on the UI thread.
Imports System.Windows.Forms
Imports System.Drawing

Namespace Grasshopper.GUI
Public Class GH_TooltipDelayTrackerEventArgs
  Inherits EventArgs

  Protected m_delay As Integer
  Protected m_start As Point

  Public Sub New(ByVal nDelay As Integer, ByVal nStart As Point)
    m_delay = nDelay
    m_start = nStart
  End Sub

  Public ReadOnly Property Delay() As Integer
    Get
      Return m_delay
    End Get
  End Property
  Public ReadOnly Property CursorAtStart() As Point
    Get
      Return m_start
    End Get
  End Property
End Class

Public Class GH_TooltipDelayTracker
  Public Event DelayExpired(ByVal sender As GH_TooltipDelayTracker, ByVal e As GH_TooltipDelayTrackerEventArgs)
  Public Delegate Sub OnDelayExpired(ByVal sender As GH_TooltipDelayTracker, ByVal e As GH_TooltipDelayTrackerEventArgs)

  Protected m_timer As Timer
  Protected m_delay As Integer
  Protected m_track_start As Point

  Public Property Delay() As Integer
    Get
      Return m_delay
    End Get
    Set(ByVal value As Integer)
      ' Clamped to at least 1 because a Windows Forms Timer refuses intervals below 1; for
      ' example, Start(0) gives a Delay of 1.
      m_delay = Math.Max(value, 1)
    End Set
  End Property
  Public ReadOnly Property TrackFrom() As Point
    Get
      Return m_track_start
    End Get
  End Property

  Public Sub [Stop]()
    If (m_timer Is Nothing) Then Return
    m_timer.Stop()
    ' Detaching the handler before dropping the reference keeps the discarded timer from calling
    ' TimerExpire.
    RemoveHandler m_timer.Tick, AddressOf TimerExpire
    m_timer = Nothing
  End Sub
  Public Sub Start()
    ' Uses a default delay of 250 ms.
    Me.Start(250)
  End Sub
  Public Sub Start(ByVal nDelay As Integer)
    Me.Stop()

    Me.Delay = nDelay
    ' The start position is captured now and handed to handlers unchanged, whatever the cursor
    ' does during the delay.
    m_track_start = Cursor.Position
    m_timer = New Timer()
    AddHandler m_timer.Tick, AddressOf Me.TimerExpire
    m_timer.Interval = m_delay
    m_timer.Start()
  End Sub

  Protected Sub TimerExpire(ByVal sender As Object, ByVal event_args As System.EventArgs)
    ' Stopping first makes the timer fire only once and leaves the tracker idle, so a handler can
    ' restart it.
    Me.Stop()
    Dim e As New GH_TooltipDelayTrackerEventArgs(m_delay, m_track_start)
    RaiseEvent DelayExpired(Me, e)
  End Sub

End Class
End Namespace
