' Animates a value over time between two values of a numeric or System.Drawing type. The shared
' GH_Animator factories pick a start and end time, either now plus a millisecond duration or
' explicit times, and pair them with one of the fixed interpolators to build a GH_Animator(Of T).
' Each call to CurrentValue reads the UTC clock and turns the elapsed fraction of the window into
' a factor. The Interpolation mode may reshape that factor before the stored delegate blends the
' two values. AdjustAnimation retargets an animation while it runs by freezing the current value
' as the new start.
Option Strict On

Namespace Grasshopper.GUI
  Public NotInheritable Class GH_Animator
    ''' <summary>
    ''' The class only holds shared factories and interpolators, so it is never instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

#Region "Integer Animators"
    ''' <summary>
    ''' With no duration the window has zero length, so CurrentValue returns B on its first call and
    ''' the value jumps instead of animating.
    ''' </summary>
    Public Shared Function IntegerAnimator(ByVal A As Integer, ByVal B As Integer) As GH_Animator(Of Integer)
      Return IntegerAnimator(A, B, 0)
    End Function
    ''' <summary>
    ''' The duration is in milliseconds and is scaled to ticks as a Long. A negative duration gives
    ''' an end before the start, which the constructor clamps back to the start, so B again appears
    ''' at once.
    ''' </summary>
    Public Shared Function IntegerAnimator(ByVal A As Integer, ByVal B As Integer, ByVal duration As Integer) As GH_Animator(Of Integer)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return IntegerAnimator(A, B, t0, t1)
    End Function
    ''' <summary>
    ''' Explicit times are compared against DateTime.UtcNow, and DateTime comparison ignores Kind,
    ''' so local times would shift the window by the UTC offset.
    ''' </summary>
    Public Shared Function IntegerAnimator(ByVal A As Integer, ByVal B As Integer, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of Integer)
      Return New GH_Animator(Of Integer)(A, B, time0, time1, AddressOf InterpolateInteger)
    End Function
#End Region

#Region "Single Animators"
    Public Shared Function SingleAnimator(ByVal A As Single, ByVal B As Single) As GH_Animator(Of Single)
      Return SingleAnimator(A, B, 0)
    End Function
    Public Shared Function SingleAnimator(ByVal A As Single, ByVal B As Single, ByVal duration As Integer) As GH_Animator(Of Single)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return SingleAnimator(A, B, t0, t1)
    End Function
    Public Shared Function SingleAnimator(ByVal A As Single, ByVal B As Single, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of Single)
      Return New GH_Animator(Of Single)(A, B, time0, time1, AddressOf InterpolateSingle)
    End Function
#End Region

#Region "Double Animators"
    Public Shared Function DoubleAnimator(ByVal A As Double, ByVal B As Double) As GH_Animator(Of Double)
      Return DoubleAnimator(A, B, 0)
    End Function
    Public Shared Function DoubleAnimator(ByVal A As Double, ByVal B As Double, ByVal duration As Integer) As GH_Animator(Of Double)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return DoubleAnimator(A, B, t0, t1)
    End Function
    Public Shared Function DoubleAnimator(ByVal A As Double, ByVal B As Double, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of Double)
      Return New GH_Animator(Of Double)(A, B, time0, time1, AddressOf InterpolateDouble)
    End Function
#End Region

#Region "Decimal Animators"
    Public Shared Function DecimalAnimator(ByVal A As Decimal, ByVal B As Decimal) As GH_Animator(Of Decimal)
      Return DecimalAnimator(A, B, 0)
    End Function
    Public Shared Function DecimalAnimator(ByVal A As Decimal, ByVal B As Decimal, ByVal duration As Integer) As GH_Animator(Of Decimal)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return DecimalAnimator(A, B, t0, t1)
    End Function
    Public Shared Function DecimalAnimator(ByVal A As Decimal, ByVal B As Decimal, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of Decimal)
      Return New GH_Animator(Of Decimal)(A, B, time0, time1, AddressOf InterpolateDecimal)
    End Function
#End Region

#Region "IPoint Animators"
    Public Shared Function PointAnimator(ByVal A As Point, ByVal B As Point) As GH_Animator(Of Point)
      Return PointAnimator(A, B, 0)
    End Function
    Public Shared Function PointAnimator(ByVal A As Point, ByVal B As Point, ByVal duration As Integer) As GH_Animator(Of Point)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return PointAnimator(A, B, t0, t1)
    End Function
    Public Shared Function PointAnimator(ByVal A As Point, ByVal B As Point, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of Point)
      Return New GH_Animator(Of Point)(A, B, time0, time1, AddressOf InterpolatePoint)
    End Function
#End Region

#Region "IPointF Animators"
    Public Shared Function PointFAnimator(ByVal A As PointF, ByVal B As PointF) As GH_Animator(Of PointF)
      Return PointFAnimator(A, B, 0)
    End Function
    Public Shared Function PointFAnimator(ByVal A As PointF, ByVal B As PointF, ByVal duration As Integer) As GH_Animator(Of PointF)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return PointFAnimator(A, B, t0, t1)
    End Function
    Public Shared Function PointFAnimator(ByVal A As PointF, ByVal B As PointF, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of PointF)
      Return New GH_Animator(Of PointF)(A, B, time0, time1, AddressOf InterpolatePointF)
    End Function
#End Region

#Region "Rectangle Animators"
    Public Shared Function RectangleAnimator(ByVal A As Rectangle, ByVal B As Rectangle) As GH_Animator(Of Rectangle)
      Return RectangleAnimator(A, B, 0)
    End Function
    Public Shared Function RectangleAnimator(ByVal A As Rectangle, ByVal B As Rectangle, ByVal duration As Integer) As GH_Animator(Of Rectangle)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return RectangleAnimator(A, B, t0, t1)
    End Function
    Public Shared Function RectangleAnimator(ByVal A As Rectangle, ByVal B As Rectangle, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of Rectangle)
      Return New GH_Animator(Of Rectangle)(A, B, time0, time1, AddressOf InterpolateRectangle)
    End Function
#End Region

#Region "RectangleF Animators"
    Public Shared Function RectangleFAnimator(ByVal A As RectangleF, ByVal B As RectangleF) As GH_Animator(Of RectangleF)
      Return RectangleFAnimator(A, B, 0)
    End Function
    Public Shared Function RectangleFAnimator(ByVal A As RectangleF, ByVal B As RectangleF, ByVal duration As Integer) As GH_Animator(Of RectangleF)
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      Return RectangleFAnimator(A, B, t0, t1)
    End Function
    Public Shared Function RectangleFAnimator(ByVal A As RectangleF, ByVal B As RectangleF, ByVal time0 As DateTime, ByVal time1 As DateTime) As GH_Animator(Of RectangleF)
      Return New GH_Animator(Of RectangleF)(A, B, time0, time1, AddressOf InterpolateRectangleF)
    End Function
#End Region

#Region "Fixed Interpolators"
    ''' <summary>
    ''' This is a linear blend where factor 0 gives A and factor 1 gives B; for example A=10, B=20
    ''' and factor 0.25 give 12.5. Factors outside 0..1 extrapolate, but CurrentValue never passes
    ''' one.
    ''' </summary>
    Public Shared Function InterpolateDouble(ByVal A As Double, ByVal B As Double, ByVal factor As Double) As Double
      Return A + factor * (B - A)
    End Function
    Public Shared Function InterpolateSingle(ByVal A As Single, ByVal B As Single, ByVal factor As Double) As Single
      Return Convert.ToSingle(A + factor * (B - A))
    End Function
    Public Shared Function InterpolateInteger(ByVal A As Integer, ByVal B As Integer, ByVal factor As Double) As Integer
      ' Convert.ToInt32 rounds to the nearest integer with ties going to even. With A=0 and factor
      ' 0.5, B=3 gives 1.5, which becomes 2, and B=5 gives 2.5, which also becomes 2.
      Return Convert.ToInt32(A + factor * (B - A))
    End Function
    Public Shared Function InterpolateDecimal(ByVal A As Decimal, ByVal B As Decimal, ByVal factor As Double) As Decimal
      ' A and B - A are converted to Double before blending, so the result has only Double
      ' precision rather than full Decimal precision.
      Return Convert.ToDecimal(Convert.ToDouble(A) + factor * Convert.ToDouble(B - A))
    End Function
    Public Shared Function InterpolatePoint(ByVal A As Point, ByVal B As Point, ByVal factor As Double) As Point
      Dim x As Integer = InterpolateInteger(A.X, B.X, factor)
      Dim y As Integer = InterpolateInteger(A.Y, B.Y, factor)
      Return New Point(x, y)
    End Function
    Public Shared Function InterpolatePointF(ByVal A As PointF, ByVal B As PointF, ByVal factor As Double) As PointF
      Dim x As Single = InterpolateSingle(A.X, B.X, factor)
      Dim y As Single = InterpolateSingle(A.Y, B.Y, factor)
      Return New PointF(x, y)
    End Function
    Public Shared Function InterpolateRectangle(ByVal A As Rectangle, ByVal B As Rectangle, ByVal factor As Double) As Rectangle
      ' Edges are blended rather than sizes, so the width comes out as rounded right minus rounded
      ' left. For example, left 0→10 and right 5→15 at factor 0.5 give 5 and 10, a width of 5.
      Dim left As Integer = InterpolateInteger(A.Left, B.Left, factor)
      Dim top As Integer = InterpolateInteger(A.Top, B.Top, factor)
      Dim right As Integer = InterpolateInteger(A.Right, B.Right, factor)
      Dim bottom As Integer = InterpolateInteger(A.Bottom, B.Bottom, factor)
      Return Rectangle.FromLTRB(left, top, right, bottom)
    End Function
    Public Shared Function InterpolateRectangleF(ByVal A As RectangleF, ByVal B As RectangleF, ByVal factor As Double) As RectangleF
      Dim left As Single = InterpolateSingle(A.Left, B.Left, factor)
      Dim top As Single = InterpolateSingle(A.Top, B.Top, factor)
      Dim right As Single = InterpolateSingle(A.Right, B.Right, factor)
      Dim bottom As Single = InterpolateSingle(A.Bottom, B.Bottom, factor)
      Return RectangleF.FromLTRB(left, top, right, bottom)
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Represents a fully functional animator.
  ''' </summary>
  Public Class GH_Animator(Of T)
    ''' <summary>
    ''' These are the start and end of the window in UTC; both constructors guarantee that m_time1
    ''' is not earlier than m_time0.
    ''' </summary>
    Private m_time0 As DateTime
    Private m_time1 As DateTime
    ''' <summary>
    ''' The delegate is set once; AdjustAnimation replaces the values and times but keeps this
    ''' delegate.
    ''' </summary>
    Private ReadOnly m_interpolator As Interpolate

    Private _ValueA As T
    Private _ValueB As T

    ''' <summary>
    ''' When called from CurrentValue, the factor lies strictly between 0 and 1, because the
    ''' endpoints return ValueA or ValueB without calling the delegate.
    ''' </summary>
    Public Delegate Function Interpolate(ByVal A As T, ByVal B As T, ByVal factor As Double) As T
    ''' <summary>
    ''' The window starts at construction time. A negative span becomes zero, so such an animator
    ''' reports B from its first CurrentValue call.
    ''' </summary>
    Public Sub New(ByVal A As T, ByVal B As T, ByVal duration As TimeSpan, ByVal interpolator As Interpolate)
      If interpolator Is Nothing Then Throw New ArgumentNullException("interpolator")
      If duration.Ticks < 0 Then duration = New TimeSpan(0)
      ValueA = A
      ValueB = B
      m_time0 = DateTime.UtcNow
      m_time1 = m_time0 + duration
      m_interpolator = interpolator

      Me.Interpolation = GH_Interpolation.Linear
    End Sub
    ''' <summary>
    ''' Swapped times are not rejected. The end is pulled back to the start, giving a zero-length
    ''' window that yields B once the clock reaches it.
    ''' </summary>
    Public Sub New(ByVal A As T, ByVal B As T, ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal interpolator As Interpolate)
      If interpolator Is Nothing Then Throw New ArgumentNullException("interpolator")
      If endTime < startTime Then endTime = startTime
      ValueA = A
      ValueB = B
      m_time0 = startTime
      m_time1 = endTime
      m_interpolator = interpolator

      Me.Interpolation = GH_Interpolation.Linear
    End Sub

    Public Property ValueA() As T
      Get
        Return Me._ValueA
      End Get
      Set(value As T)
        Me._ValueA = value
      End Set
    End Property

    Public Property ValueB() As T
      Get
        Return Me._ValueB
      End Get
      Set(value As T)
        Me._ValueB = value
      End Set
    End Property

    Public Property Interpolation() As GH_Interpolation
      Get
        Return Me._Interpolation
      End Get
      Set(value As GH_Interpolation)
        Me._Interpolation = value
      End Set
    End Property

    ''' <summary>
    ''' The length of the current window is reused as the new duration, counted from now. For
    ''' example, a 300 ms animation retargeted halfway runs another full 300 ms from the frozen
    ''' midpoint.
    ''' </summary>
    Public Sub AdjustAnimation(ByVal newTarget As T)
      AdjustAnimation(newTarget, Convert.ToInt32((m_time1 - m_time0).TotalMilliseconds))
    End Sub
    Public Sub AdjustAnimation(ByVal newTarget As T, ByVal duration As Integer)
      If duration < 0 Then duration = 0
      Dim t0 As DateTime = DateTime.UtcNow
      Dim t1 As DateTime = t0 + New TimeSpan(TimeSpan.TicksPerMillisecond * duration)
      AdjustAnimation(newTarget, t0, t1)
    End Sub
    Public Sub AdjustAnimation(ByVal newTarget As T, ByVal newStartTime As DateTime, ByVal newEndTime As DateTime)
      ' CurrentValue must be read before the times are replaced, so the new run starts where the
      ' old one currently is. Sampling after the swap would measure against the new window and
      ' return the old ValueA, causing a visible jump.
      ValueA = CurrentValue()
      ValueB = newTarget
      m_time0 = newStartTime
      m_time1 = newEndTime
    End Sub

    ''' <summary>
    ''' Both boundaries count as During, so at exactly m_time1 the phase is During even though
    ''' CurrentValue already returns ValueB.
    ''' </summary>
    Public ReadOnly Property Phase As GH_AnimationPhase
      Get
        Dim d As DateTime = DateTime.UtcNow
        If d < m_time0 Then Return GH_AnimationPhase.Before
        If d > m_time1 Then Return GH_AnimationPhase.After
        Return GH_AnimationPhase.During
      End Get
    End Property
    Public Function CurrentValue() As T
      Dim d As DateTime = DateTime.UtcNow
      If d >= m_time1 Then Return ValueB
      If d <= m_time0 Then Return ValueA
      ' This is the fraction of the window that has elapsed, in ticks; for example, a 1000 ms
      ' window read 250 ms in gives 0.25. The divisor is non-zero because reaching this line
      ' requires m_time0 < d < m_time1.
      Dim factor As Double = CDbl(d.Ticks - m_time0.Ticks) / CDbl(m_time1.Ticks - m_time0.Ticks)

      ' None and NearestNeighbour return an endpoint without calling the interpolator. The easing
      ' modes reshape factor, while Linear and any unlisted value leave it unchanged.
      Select Case Me.Interpolation
        Case GH_Interpolation.None
          ' ValueA is held for the whole window; ValueB appears only through the end-time check
          ' above.
          Return ValueA
        Case GH_Interpolation.NearestNeighbour
          If 0.5 > factor Then
            Return ValueA
          Else
            Return ValueB
          End If

        Case GH_Interpolation.EaseIn
          ' Eases in with a slow start: 0.25 becomes 1 - cos(0.125π) ≈ 0.076.
          factor = -Math.Cos((factor * 0.5) * Math.PI) + 1
        Case GH_Interpolation.EaseOut
          ' Eases out with a fast start and slow finish: 0.25 becomes sin(0.125π) ≈ 0.383.
          factor = Math.Sin((factor * 0.5) * Math.PI)
        Case GH_Interpolation.EaseInAndOut
          ' Slow at both ends: 0.25 becomes 0.5 - 0.5·cos(0.25π) ≈ 0.146, while 0.5 stays 0.5.
          factor = (-Math.Cos(factor * Math.PI) * 0.5) + 0.5
      End Select

      Return m_interpolator(ValueA, ValueB, factor)
    End Function

    Private _Interpolation As GH_Interpolation
  End Class
End Namespace
