Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Drives a four-phase fade from the canvas zoom. Hidden and Shown are at rest. Showing and
  ''' Hiding interpolate over Duration milliseconds between m_t0 and m_t1, which are DateTime ticks.
  ''' </summary>
  Public Class GH_ZoomFadeAnimator
    Private m_t0 As Long
    Private m_t1 As Long
    ''' <summary>
    ''' This must stay a field. FadeIn and FadeOut set T0 and T1 on it in place, which only persists
    ''' on a variable, not on a structure returned by a property.
    ''' </summary>
    Private m_blend As New Rhino.Geometry.Interval()

    Private m_phase As GH_ZoomFadePhase
    Private m_duration As Integer
    Private m_threshold As Single
    Private m_trigger As Boolean

    Public Const Delay As Integer = 25 'Milliseconds; ~40fps

#Region " Construction "
    ''' <summary>
    ''' Initialises a new instance of the GH_ZoomFadeAnimator class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initialises a new instance of the GH_ZoomFadeAnimator class with a given Threshold.
    ''' </summary>
    ''' <param name="threshold"></param>
    Public Sub New(threshold As Single)
      Me.New()
      Me.Threshold = threshold
    End Sub

    ''' <summary>
    ''' Initialises a new instance of the GH_ZoomFadeAnimator class with a given Threshold and Duration.
    ''' </summary>
    ''' <param name="threshold"></param>
    ''' <param name="duration"></param>
    Public Sub New(threshold As Single, duration As Integer)
      Me.New(threshold)
      Me.Duration = duration
    End Sub
#End Region

#Region " Public Properties " 'Fade Properties
    ''' <summary>
    ''' Gets or sets the zoom level at which the transition occurs.
    ''' </summary>
    Public Property Threshold() As Single
      Get
        Return Me.m_threshold
      End Get
      Set(value As Single)
        Me.m_threshold = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the fade duration in milliseconds.
    ''' </summary>
    Public Property Duration() As Integer
      Get
        Return Me.m_duration
      End Get
      Set(value As Integer)
        ' Negative durations are clamped to zero.
        Me.m_duration = Math.Max(value, 0)
      End Set
    End Property

    ''' <summary>
    ''' Gets the current fade phase.
    ''' </summary>
    Public ReadOnly Property Phase() As GH_ZoomFadePhase
      Get
        Return Me.m_phase
      End Get
    End Property

    ''' <summary>
    ''' Gets whether or not the fade is finished.
    ''' </summary>
    Public ReadOnly Property IsFinished() As Boolean
      Get
        If (m_phase = GH_ZoomFadePhase.Hidden) OrElse (m_phase = GH_ZoomFadePhase.Shown) Then Return True
        ' A transition counts as finished once the clock passes m_t1, even before Evaluate has
        ' moved the phase to Hidden or Shown.
        Return DateTime.Now.Ticks >= Me.m_t1
      End Get
    End Property

    ''' <summary>
    ''' If the animator thinks the fade should be completed, then this property will 
    ''' return True. Otherwise it will return False.
    ''' </summary>
    Public Property TriggerUpdate() As Boolean
      Get
        Return Me.m_trigger
      End Get
      Set(value As Boolean)
        Me.m_trigger = value
      End Set
    End Property

    ''' <summary>
    ''' Gets the current blend factor as an alpha value.
    ''' </summary>
    Public ReadOnly Property FadeAlpha() As Integer
      Get
        If (m_phase = GH_ZoomFadePhase.Hidden) Then Return 0
        If (m_phase = GH_ZoomFadePhase.Shown) Then Return 255

        Dim a As Double = FadeFactor
        If (a >= 1.0) Then Return 255
        If (a <= 0.0) Then Return 0

        ' Convert.ToInt32 rounds half to even, so a factor of 0.5 gives 127.5 and then 128.
        Return Convert.ToInt32(a * 255.0)
      End Get
    End Property

    ''' <summary>
    ''' Gets the current blend factor as a number between 0.0 and 1.0.
    ''' </summary>
    Public ReadOnly Property FadeFactor() As Double
      Get
        If (m_phase = GH_ZoomFadePhase.Hidden) Then Return 0.0
        If (m_phase = GH_ZoomFadePhase.Shown) Then Return 1.0

        If (m_t1 <= m_t0) Then Return 0.0 'Just in case ;-)
        Dim param As Double
        Dim current As Long = DateTime.Now.Ticks

        ' VB's / on Longs gives a Double, so the fraction is not truncated. With a 200 ms fade
        ' (2,000,000 ticks), 500,000 ticks in gives 0.25.
        param = (current - m_t0) / (m_t1 - m_t0)

        ' Both directions interpolate from T0 towards T1. Hiding sets T1 to 0, so the same code
        ' runs downwards. With T0 = 0.4 and T1 = 1.0, a param of 0.25 gives 0.55.
        If (m_phase = GH_ZoomFadePhase.Hiding) Then 'Backwards in time
          If (param <= 0.0) Then Return m_blend.T0
          If (param >= 1.0) Then Return m_blend.T1
          Return m_blend.ParameterAt(param)
        Else 'Forwards in time
          If (param <= 0.0) Then Return m_blend.T0
          If (param >= 1.0) Then Return m_blend.T1
          Return m_blend.ParameterAt(param)
        End If

      End Get
    End Property

    ''' <summary>
    ''' Evaluates the animation state based on Zoom level of canvas. This causes the
    ''' animation to start, proceed and end.
    ''' </summary>
    ''' <param name="canvas"></param>
    Public Sub Evaluate(canvas As GH_Canvas)
      Evaluate(canvas, True)
    End Sub

    ''' <summary>
    ''' Evaluates the animation state based on Zoom level of canvas. This causes the
    ''' animation to start, proceed and end.
    ''' </summary>
    ''' <param name="canvas"></param>
    ''' <param name="scheduleRedraw">If True, then this method will call canvas.ScheduleRegen
    ''' with relevant parameters.</param>
    Public Sub Evaluate(canvas As GH_Canvas, scheduleRedraw As Boolean)
      Dim zoom As Single = canvas.Viewport.Zoom

      ' An equal zoom counts as shown. The Showing and Hiding phases schedule a regen on every
      ' call, so the canvas keeps repainting every Delay ms until the fade settles.
      Select Case m_phase
        Case GH_ZoomFadePhase.Hidden
          If (zoom >= Threshold) Then
            If (scheduleRedraw) Then
              canvas.ScheduleRegen(GH_ZoomFadeAnimator.Delay)
            End If
            FadeIn()
          End If

        Case GH_ZoomFadePhase.Hiding
          If (scheduleRedraw) Then
            canvas.ScheduleRegen(GH_ZoomFadeAnimator.Delay)
          End If

          ' Reversing mid-fade starts the new fade from the current factor, so the alpha does not
          ' jump.
          If (zoom >= Threshold) Then
            FadeIn()
          ElseIf (DateTime.Now.Ticks >= m_t1) Then
            m_phase = GH_ZoomFadePhase.Hidden
          End If

        Case GH_ZoomFadePhase.Shown
          If (zoom < Threshold) Then
            If (scheduleRedraw) Then
              canvas.ScheduleRegen(GH_ZoomFadeAnimator.Delay)
            End If
            FadeOut()
          End If

        Case GH_ZoomFadePhase.Showing
          If (scheduleRedraw) Then
            canvas.ScheduleRegen(GH_ZoomFadeAnimator.Delay)
          End If

          If (zoom < Threshold) Then
            FadeOut()
          ElseIf (DateTime.Now.Ticks >= m_t1) Then
            m_phase = GH_ZoomFadePhase.Shown
          End If

      End Select

    End Sub

#End Region

#Region " Private Methods "
    Private Sub FadeIn()
      If m_phase = GH_ZoomFadePhase.Showing Then Return
      If m_phase = GH_ZoomFadePhase.Shown Then Return

      ' FadeFactor must be read before m_phase and the times change, because it depends on them.
      ' From Hidden it yields 0.
      m_blend.T0 = Me.FadeFactor
      m_blend.T1 = 1.0

      ' When the current factor already equals the target, there is nothing to animate, so the
      ' phase jumps straight to its resting state.
      If (Math.Abs(m_blend.Min - m_blend.Max) < 0.00001) Then 'Too small interval, disable fading
        m_phase = GH_ZoomFadePhase.Shown
      Else
        m_t0 = DateTime.Now.Ticks
        ' TicksPerMillisecond is 10,000, so 200 ms ends 2,000,000 ticks later. The product is a
        ' Long, so any Integer duration fits.
        m_t1 = (DateTime.Now + New TimeSpan(Me.Duration * TimeSpan.TicksPerMillisecond)).Ticks
        m_phase = GH_ZoomFadePhase.Showing
      End If
    End Sub
    Private Sub FadeOut()
      If m_phase = GH_ZoomFadePhase.Hiding Then Return
      If m_phase = GH_ZoomFadePhase.Hidden Then Return

      ' FadeFactor must be read before m_phase and the times change. From Shown it yields 1.
      m_blend.T0 = Me.FadeFactor
      m_blend.T1 = 0.0

      If (Math.Abs(m_blend.Min - m_blend.Max) < 0.00001) Then 'Too small interval, disable fading
        m_phase = GH_ZoomFadePhase.Hidden
      Else
        m_t0 = DateTime.Now.Ticks
        m_t1 = (DateTime.Now + New TimeSpan(Me.Duration * TimeSpan.TicksPerMillisecond)).Ticks
        m_phase = GH_ZoomFadePhase.Hiding
      End If
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Hidden is the zero member, so a new animator starts hidden.
  ''' </summary>
  Public Enum GH_ZoomFadePhase
    Hidden
    Hiding
    Shown
    Showing
  End Enum

End Namespace
