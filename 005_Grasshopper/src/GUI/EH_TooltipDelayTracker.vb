' Raises DelayExpired once a Windows Forms timer has run for a set delay, passing along the delay
' and the cursor position captured when tracking began. Start stops any earlier timer, records the
' cursor and arms a new timer. The first Tick stops and discards the timer before raising the
' event, so each Start yields at most one event.
Imports System
Imports System.Windows.Forms

Namespace Grasshopper.GUI
	Public Class EH_TooltipDelayTrackerEventArgs
		Inherits EventArgs

		Protected m_delay As Int32
		Protected m_start As System.Drawing.Point

		Public Sub New(ByVal nDelay As Int32, ByVal nStart As System.Drawing.Point)
			m_delay = nDelay
			m_start = nStart
		End Sub

		Public ReadOnly Property Delay() As Int32
			Get
				Return m_delay
			End Get
		End Property
		Public ReadOnly Property CursorAtStart() As System.Drawing.Point
			Get
				Return m_start
			End Get
		End Property
	End Class

	Public Class EH_TooltipDelayTracker
		Protected m_timer As Timer
		Protected m_delay As Int32
		Protected m_track_start As System.Drawing.Point

		Public Delegate Sub OnDelayExpired(ByVal sender As EH_TooltipDelayTracker, ByVal e As EH_TooltipDelayTrackerEventArgs)

		Public Event DelayExpired(ByVal sender As EH_TooltipDelayTracker, ByVal e As EH_TooltipDelayTrackerEventArgs)

		Public Property Delay() As Int32
			Get
				Return m_delay
			End Get
			Set(ByVal value As Int32)
				' Values of 0 or below are stored as 1, and Start passes this value to the timer's
				' Interval; for example, Delay = 0 stores 1.
				m_delay = Math.Max(value, 1)
			End Set
		End Property
		Public ReadOnly Property TrackFrom() As System.Drawing.Point
			Get
				Return m_track_start
			End Get
		End Property


		Public Sub [Stop]()
			If (m_timer Is Nothing) Then Return
			m_timer.[Stop]()
			' Unhooking the handler before dropping the timer keeps a stopped timer from raising
			' DelayExpired later.
			RemoveHandler m_timer.Tick, AddressOf TimerExpire
			m_timer = Nothing
		End Sub
		Public Sub Start()
			' Uses a default delay of 250 milliseconds.
			Start(250)
		End Sub
		Public Sub Start(ByVal nDelay As Int32)
			[Stop]()
			Delay = nDelay

			' This screen position is reported as CursorAtStart, so listeners can compare it with
			' where the cursor is when the delay expires.
			m_track_start = Cursor.Position

			m_timer = New Timer()
			AddHandler m_timer.Tick, AddressOf TimerExpire
			m_timer.Interval = Delay
			m_timer.Start()
		End Sub


		Protected Sub TimerExpire(ByVal sender As Object, ByVal event_args As EventArgs)
			' Stopping first makes the timer fire once; without it, Tick would repeat every Delay
			' milliseconds.
			[Stop]()

			Dim eTrackEventArgs As New EH_TooltipDelayTrackerEventArgs(Delay, m_track_start)
			RaiseEvent DelayExpired(Me, eTrackEventArgs)
		End Sub
	End Class
End Namespace
