Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Namespace Grasshopper.GUI

  ''' <summary>
  ''' GH_FadeAnimation is a small utility class that deals with transitioning 
  ''' graphical elements on the canvas.
  ''' </summary>
  Public Class GH_FadeAnimation

    Public Const Delay = 25

#Region "member"

#Region "fade"
    Private m_t0 As Long = 0
    Private m_t1 As Long = 0
    Private m_blend As New Interval(0.0, 0.0)
    Private m_phase As GH_FadePhase = GH_FadePhase.Hidden
    Private m_duration As Integer = 350
    Private m_threshold As Single = 2
    Private m_trigger As Boolean = True
#End Region

#End Region

#Region "constructors"
    Public Sub New()
      m_t0 = System.DateTime.Now.Ticks
      m_t1 = m_t0
    End Sub

    Public Sub New(threshold As Single)
      Me.New()
      Me.Threshold = threshold
    End Sub

    Public Sub New(threshold As Single, duration As Integer)
      Me.New(threshold)
      Me.Duration = duration
    End Sub
#End Region

#Region "properties"

#Region "Zoom-At-Viewport"
    Public Property Threshold() As Single
      Get
        Return m_threshold
      End Get
      Set
        m_threshold = value
      End Set
    End Property
#End Region

#Region "Fade"

    Public Property Duration() As Integer
      Get
        Return m_duration
      End Get
      Set
        ' Negative durations become 0, and the fade then settles at the next Evaluate.
        m_duration = Math.Max(value, 0)
      End Set
    End Property

    Public ReadOnly Property Phase() As GH_FadePhase
      Get
        Return m_phase
      End Get
    End Property

    Public ReadOnly Property IsFinished() As Boolean
      Get
        ' Settled phases count as finished whatever the time.
        If m_phase = GH_FadePhase.Hidden Then Return True
        If m_phase = GH_FadePhase.Shown Then Return True

        Dim ts As Long = System.DateTime.Now.Ticks
        Return ts >= m_t1
      End Get
    End Property

    Public Property TriggerUpdate() As Boolean
      Get
        Return m_trigger
      End Get
      Set(value As Boolean)
        m_trigger = value
      End Set
    End Property

#Region "pull"
    Public ReadOnly Property FadeAlpha() As Integer
      Get
        If m_phase = GH_FadePhase.Hidden Then Return 0
        If m_phase = GH_FadePhase.Shown Then Return 255

        Dim blend As Double = FadeFactor
        ' Clamps before converting so the result always stays within 0 to 255.
        If blend >= 1.0 Then Return 255
        If blend <= 0.0 Then Return 0

        Return Convert.ToInt32(blend * 255.0)
      End Get
    End Property

    Public ReadOnly Property FadeFactor() As Double
      Get
        If m_phase = GH_FadePhase.Hidden Then Return 0.0
        If m_phase = GH_FadePhase.Shown Then Return 1.0
        ' Guards the division below. The constructor starts with t0 equal to t1, and a zero
        ' duration also gives equal times.
        If m_t1 <= m_t0 Then Return 0.0

        Dim tnow As Long = System.DateTime.Now.Ticks
        ' Fraction of elapsed time. For example, halfway through gives t = 0.5; with a blend from
        ' 0.2 to 1.0 the factor is 0.6, and FadeAlpha is 153.
        Dim t As Double = (tnow - m_t0) / (m_t1 - m_t0)

        If m_phase = GH_FadePhase.Hiding Then
          If t <= 0 Then Return m_blend.T0
          If t >= 1 Then Return m_blend.T1

          Return m_blend.ParameterAt(t)
        Else
          If t <= 0 Then Return m_blend.T0
          If t >= 1 Then Return m_blend.T1
          Return m_blend.ParameterAt(t)
        End If
      End Get
    End Property
#End Region

#End Region

#End Region

#Region "methods"

#Region "public"
    ''' <summary>
    ''' Evaluates the animation based on the current computation results.
    ''' </summary>
    ''' <param name="canvas">Canvas to evaluate against.</param>
    Public Sub Evaluate(canvas As GH_Canvas)
      Evaluate(canvas, True)
    End Sub

    ''' <summary>
    ''' Evaluates the animation based on the current computation results.
    ''' </summary>
    ''' <param name="canvas">Canvas to evaluate against.</param>
    ''' <param name="value">Value to evaluate against (ususlly the viewport zoom).</param>
    Public Sub Evaluate(canvas As GH_Canvas, value As Single)
      Evaluate(canvas, value, True)
    End Sub

    ''' <summary>
    ''' Evaluates the animation based on the current computation results.
    ''' </summary>
    ''' <param name="canvas">Canvas to evaluate against.</param>
    ''' <param name="scheduleRedraw">Automatically schedules a redraw on the canvas.</param>
    Public Sub Evaluate(canvas As GH_Canvas, scheduleRedraw As Boolean)
      Evaluate(canvas, canvas.Viewport.Zoom, scheduleRedraw)
    End Sub

    ''' <summary>
    ''' Evaluates the animation based on the current computation results.
    ''' </summary>
    ''' <param name="canvas">Canvas to evaluate against.</param>
    ''' <param name="value">Value to evaluate against (ususlly the viewport zoom).</param>
    ''' <param name="scheduleRedraw">Automatically schedules a redraw on the canvas.</param>
    Public Sub Evaluate(canvas As GH_Canvas, value As Single, scheduleRedraw As Boolean)
      Select Case m_phase
        Case GH_FadePhase.Hidden
          ' Values at or above the threshold show the element; values below hide it.
          If value >= Threshold Then
            If scheduleRedraw Then canvas.ScheduleRegen(Delay)
            FadeIn()
            Return
          End If
        Case GH_FadePhase.Hiding
          ' In-between phases schedule a redraw on every call so the animation keeps advancing;
          ' settled phases only do so when the threshold is crossed.
          If scheduleRedraw Then canvas.ScheduleRegen(Delay)

          If value >= Threshold Then
            ' Interrupt the fade out, use smart reverse calculation.
            FadeIn()
            Return
          End If

          ' Only Evaluate moves a finished fade to Hidden or Shown; until then FadeFactor holds
          ' the end value of the interval.
          If System.DateTime.Now.Ticks >= m_t1 Then
            ' Finished fading away.
            m_phase = GH_FadePhase.Hidden
            Return
          End If

        Case GH_FadePhase.Shown
          If value < Threshold Then
            If scheduleRedraw Then canvas.ScheduleRegen(Delay)
            FadeOut()
            Return
          End If

        Case GH_FadePhase.Showing
          If scheduleRedraw Then canvas.ScheduleRegen(Delay)
          If value < Threshold Then
            ' Interrupt the fade in, use smart reverse calculating.
            FadeOut()
            Return
          End If

          If System.DateTime.Now.Ticks >= m_t1 Then m_phase = GH_FadePhase.Shown
        Case Else
          'This should not happen
      End Select
    End Sub

#End Region

#Region "private"

    Private Sub FadeIn()
      ' The phase is switched before FadeFactor is read, so the start value comes from the
      ' previous interval at the current time, not from the Hidden/Shown shortcut. An interrupted
      ' fade-out therefore reverses from its current opacity instead of jumping.
      m_phase = GH_FadePhase.Showing
      m_blend = New Interval(FadeFactor, 1.0)
      ' When the start value already equals the target there is nothing to animate, so the phase
      ' settles at once.
      If Not m_blend.IsSingleton Then
        m_t0 = System.DateTime.Now.Ticks
        ' Ticks are 100 ns, so one millisecond is 10000 ticks; the default 350 ms duration spans
        ' 3,500,000 ticks.
        m_t1 = m_t0 + TimeSpan.TicksPerMillisecond * Duration
      Else
        m_phase = GH_FadePhase.Shown
        m_t0 = System.DateTime.Now.Ticks
        m_t1 = m_t0 + TimeSpan.TicksPerMillisecond * Duration
      End If
    End Sub

    Private Sub FadeOut()
      m_phase = GH_FadePhase.Hiding
      m_blend = New Interval(FadeFactor, 0.0)
      If Not m_blend.IsSingleton Then
        m_t0 = System.DateTime.Now.Ticks
        m_t1 = m_t0 + TimeSpan.TicksPerMillisecond * Duration
      Else
        m_phase = GH_FadePhase.Hidden
        m_t0 = System.DateTime.Now.Ticks
        m_t1 = m_t0 + TimeSpan.TicksPerMillisecond * Duration
      End If
    End Sub

#End Region
#End Region
  End Class

End Namespace
