' Describes one animated move of a rectangle from a start box to an end box over a fixed span of
' clock ticks. Callers may read Parameter or CurrentBox at any moment. Both sample DateTime.Now,
' so the result depends only on the wall clock and no per-frame update call is needed. Parameter
' maps the elapsed fraction through a linear or cubic ease, CurrentBox passes that value to
' InterpolateBox, and ResizeContainer can reshape both end boxes while the motion runs.
Option Explicit On
Option Strict On


Imports System
Imports System.Drawing

Namespace Grasshopper.GUI.Stacks
  Public Class GH_Motion
    Private m_r0 As Rectangle
    Private m_r1 As Rectangle
    Private m_t0 As Long = -1 ' Invalid time
    Private m_t1 As Long = 0
    Private m_interpolation As GH_Interpolation = GH_Interpolation.cubic

#Region " constructors "

    ''' <summary>
    ''' Duration is in milliseconds. A DateTime tick is 100 ns, so 10000 ticks make one millisecond,
    ''' and 200 ms spans 2,000,000 ticks.
    ''' </summary>
    Public Sub New(ByVal rec_0 As Rectangle, ByVal rec_1 As Rectangle, ByVal duration As Integer)
      Me.New(rec_0, rec_1, DateTime.Now.Ticks, DateTime.Now.Ticks + duration * 10000L)
    End Sub

    Public Sub New(ByVal rec_0 As Rectangle, ByVal rec_1 As Rectangle, ByVal time_0 As Long, ByVal time_1 As Long)
      m_r0 = rec_0
      m_r1 = rec_1
      m_t0 = time_0
      m_t1 = time_1
    End Sub

#End Region

    Public Property Interpolation() As GH_Interpolation
      Get
        Return m_interpolation
      End Get
      Set(ByVal value As GH_Interpolation)
        m_interpolation = value
      End Set
    End Property

    ''' <summary>
    ''' This stays True before the start time as well; it only turns False once the clock reaches
    ''' t1.
    ''' </summary>
    Public ReadOnly Property InMotion() As Boolean
      Get
        Return DateTime.Now.Ticks < m_t1
      End Get
    End Property

    Public ReadOnly Property t0() As Long
      Get
        Return m_t0
      End Get
    End Property

    Public ReadOnly Property t1() As Long
      Get
        Return m_t1
      End Get
    End Property

    Public ReadOnly Property Parameter() As Double
      Get
        ' The two clamps also guard the division: when t0 equals t1, one of them always returns
        ' first, so a zero duration yields 1.0 at once.
        Dim now As Long = DateTime.Now.Ticks
        If now >= m_t1 Then
          Return 1.0
        End If
        If now <= m_t0 Then
          Return 0.0
        End If

        Dim t As Double = CDbl(now - m_t0) / CDbl(m_t1 - m_t0)

        Select Case m_interpolation
          Case GH_Interpolation.linear
            Return t
          Case Else
            ' Smoothstep ease, slow at both ends: t = 0.25 gives 0.0625 * 2.5 = 0.15625, and t =
            ' 0.5 gives exactly 0.5.
            Return t * t * (3.0 - 2.0 * t)
        End Select

      End Get
    End Property

    Public ReadOnly Property InitialBox() As Rectangle
      Get
        Return m_r0
      End Get
    End Property

    Public ReadOnly Property FinalBox() As Rectangle
      Get
        Return m_r1
      End Get
    End Property

    Public ReadOnly Property CurrentBox() As Rectangle
      Get
        Dim t As Double = Parameter

        If t <= 0 Then
          Return m_r0
        End If
        If t >= 1.0 Then
          Return m_r1
        End If

        Return InterpolateBox(t)
      End Get
    End Property

    Public Sub ResizeContainer(ByVal region As Rectangle, ByVal fit_horizontal As Boolean, ByVal fit_vertical As Boolean)
      If fit_horizontal Then
        m_r0.X = region.X : m_r0.Width = region.Width
        m_r1.X = region.X : m_r1.Width = region.Width
      End If
      If fit_vertical Then
        m_r0.Y = region.Y : m_r0.Height = region.Height
        m_r1.Y = region.Y : m_r1.Height = region.Height
      End If
    End Sub

    Private Function InterpolateBox(ByVal t As Double) As Rectangle
      ' Convert.ToInt32 rounds to the nearest integer with ties to even. Moving X from 0 to 100 at
      ' 0.15625 gives 15.625, which is placed at 16.
      Return New Rectangle( _
        Convert.ToInt32(m_r0.X + t * (m_r1.X - m_r0.X)), _
        Convert.ToInt32(m_r0.Y + t * (m_r1.Y - m_r0.Y)), _
        Convert.ToInt32(m_r0.Width + t * (m_r1.Width - m_r0.Width)), _
        Convert.ToInt32(m_r0.Height + t * (m_r1.Height - m_r0.Height)))
    End Function
  End Class
End Namespace
