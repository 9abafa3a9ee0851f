' Tracks a pointer as it moves around a pivot and measures how far it has turned, keeping the
' caller's starting value alongside for reference. Each AddFrame call records the point, the pivot
' at that moment, the time, and the direction angle normalised to [0, 2π). TotalAngle then adds up
' the signed step between each pair of consecutive frames, and TotalTurns expresses that sum in
' whole revolutions.
Namespace Grasshopper.GUI

  ''' <summary/>
  Public Structure GH_RotationalFrame
    ''' <summary/>
    Public Property Pivot As PointF
    ''' <summary/>
    Public Property Point As PointF
    ''' <summary/>
    Public Property Angle As Double
    ''' <summary/>
    Public Property Time As DateTime
  End Structure

  ''' <summary/>
  Public Class GH_RotationalTuningData(Of T)

    Dim m_initialValue As T
    Dim m_track As List(Of GH_RotationalFrame)

    ''' <summary/>
    Public Sub New(ByVal initialValue As T, ByVal pivot As PointF)
      Me.m_track = New List(Of GH_RotationalFrame)()
      Me.m_initialValue = initialValue
      Me.Pivot = pivot
    End Sub
    ''' <summary/>
    Public Sub New(ByVal initialValue As T, ByVal pivot As PointF, ByVal initialPoint As PointF)
      Me.New(initialValue, pivot)
      Me.AddFrame(initialPoint)
    End Sub

    ''' <summary/>
    Public ReadOnly Property InitialValue() As T
      Get
        Return Me.m_initialValue
      End Get
    End Property

    ''' <summary/>
    Public Property Pivot As PointF

    ''' <summary/>
    Public ReadOnly Property FrameCount As Integer
      Get
        Return m_track.Count
      End Get
    End Property
    ''' <summary/>
    Default Public ReadOnly Property Frame(index As Integer) As GH_RotationalFrame
      Get
        If index < 0 Then Throw New IndexOutOfRangeException("index must be equal to or larger than zero")
        If index >= Me.m_track.Count Then Throw New IndexOutOfRangeException("index must be less than the FrameCount")
        Return m_track(index)
      End Get
    End Property

    ''' <summary/>
    Public Sub AddFrame(point As PointF)

      ' A point on the pivot has no direction, so it is dropped and FrameCount stays unchanged.
      If point = Pivot Then Return

      Dim angle As Double = Math.Atan2(point.Y - Pivot.Y, point.X - Pivot.X)
      ' Atan2 returns (-π, π]; adding 2π to negatives maps it to [0, 2π), e.g. -π/2 becomes 3π/2.
      If angle < 0.0 Then angle = angle + 2.0 * Math.PI

      Dim newFrame As GH_RotationalFrame
      newFrame.Time = DateTime.Now
      newFrame.Point = point
      newFrame.Pivot = Pivot
      newFrame.Angle = angle

      m_track.Add(newFrame)

    End Sub

    ''' <summary/>
    Public Function TotalAngle() As Double

      Dim angle As Double = 0.0
      ' With fewer than two frames the loop never runs and the result is 0.
      For i As Integer = 1 To m_track.Count - 1 Step 1
        Dim anglePrev As Double = m_track(i - 1).Angle
        Dim angleCurr As Double = m_track(i).Angle

        ' The three candidates differ by whole turns, and the one with the smallest magnitude
        ' wins, so crossing the 0/2π seam counts as a short step. Example: prev 6.2, curr 0.1
        ' gives alpha1 -6.1, alpha2 about 0.183, alpha3 about -12.38, so 0.183 is added.
        Dim alpha1 As Double = angleCurr - anglePrev
        Dim alpha2 As Double = angleCurr - (anglePrev - 2.0 * Math.PI)
        Dim alpha3 As Double = angleCurr - (anglePrev + 2.0 * Math.PI)

        If Math.Abs(alpha1) <= Math.Abs(alpha2) AndAlso Math.Abs(alpha1) <= Math.Abs(alpha3) Then
          angle += alpha1
        ElseIf Math.Abs(alpha2) <= Math.Abs(alpha1) AndAlso Math.Abs(alpha2) <= Math.Abs(alpha3) Then
          angle += alpha2
        Else
          angle += alpha3
        End If

      Next

      Return angle
    End Function
    Public Function TotalTurns() As Double
      ' Signed like TotalAngle, e.g. a total of π gives 0.5 turns.
      Return Me.TotalAngle() / (2.0 * Math.PI)
    End Function

  End Class

End Namespace
