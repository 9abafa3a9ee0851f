' Holds small data models for quick charts: a tag tally for pie charts, and line graphs built from
' sampled values. A bundle turns a sample array into normalised (0 to 1) points, splits it into
' tracks wherever a NaN appears and places dots at the edges of each gap. Tracks and dots store
' only normalised coordinates. A frame supplies the screen rectangle, zoom and data range; every
' render, tag and hit-test call receives it to map points to the screen or back to data values.
Option Strict On

Imports System.Drawing
Imports GH_Util
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Tallies how often each tag string is added. Pairs stay ordered by a natural comparison of
  ''' their tags, and the total counts every call.
  ''' </summary>
  Public Class GH_PieChartDataSet

    Dim m_total_valence As Integer = 0
    Dim m_pairs As New SortedList(Of String, GH_PieChartPair)(New GH_NaturalComparer)

    Public ReadOnly Property TotalValence() As Integer
      Get
        Return m_total_valence
      End Get
    End Property

    Public ReadOnly Property Pairs() As Generic.IList(Of GH_PieChartPair)
      Get
        Return m_pairs.Values
      End Get
    End Property
    ''' <summary>
    ''' A new tag starts a pair with value 1, and a repeated tag increments its existing pair.
    ''' Adding "a", "b", "a" gives a→2, b→1 and a total valence of 3.
    ''' </summary>
    Public Sub AddTag(ByVal tag As String)
      Dim index As Integer = m_pairs.IndexOfKey(tag)
      If index < 0 Then
        m_pairs.Add(tag, New GH_PieChartPair(tag, 1))
      Else
        m_pairs.Values(index).val += 1
      End If
      m_total_valence += 1
    End Sub

  End Class

  Public Class GH_QuickGraphBundle
    'Holds a complete set of tracks that represent a graph.

    Private ReadOnly _tracks As New List(Of GH_QuickGraphTrack)()
    Private ReadOnly _dots As New List(Of GH_QuickGraphDot)()
    Private ReadOnly _colour As Color

    ''' <summary>
    ''' Each sample maps to x = index / (length - 1) and y = (value - minY) / (maxY - minY), so the
    ''' first sample lands at x 0 and the last at x 1.
    ''' </summary>
    Public Sub New(ByVal colour As Color, ByVal samples() As Double, ByVal minY As Double, ByVal maxY As Double)
      If samples Is Nothing Then Throw New ArgumentNullException("samples")

      _colour = colour

      Dim count As Integer = samples.Length - 1
      Dim pts As New List(Of PointF)(samples.Length)

      ' The flag starts as invalid when the first sample is NaN, so the first valid sample after
      ' leading NaNs still gets an opening dot.
      Dim last_value_was_invalid As Boolean = samples.Length > 0 AndAlso Double.IsNaN(samples(0))
      For i As Integer = 0 To count
        Dim value_is_invalid As Boolean = Double.IsNaN(samples(i))

        ' Only the first NaN of a run closes the current run: its last point becomes a dot, and
        ' the run becomes a track if it holds two or more points. For example, [1, NaN, 3, 4]
        ' gives dots at x 0 and x 2/3 and one track from x 2/3 to x 1. A lone valid sample between
        ' NaNs gets two dots at the same spot and no track.
        If value_is_invalid Then
          If last_value_was_invalid = False Then
            last_value_was_invalid = True
            If pts.Count > 0 Then
              _dots.Add(New GH_QuickGraphDot(pts(pts.Count - 1)))
            End If
            If pts.Count > 1 Then
              _tracks.Add(New GH_QuickGraphTrack(pts.ToArray()))
            End If
            pts.Clear()
          End If
        Else
          Dim x As Single = System.Convert.ToSingle(i) / count
          Dim y As Single = System.Convert.ToSingle((samples(i) - minY) / (maxY - minY))
          Dim pt As New PointF(x, y)
          pts.Add(pt)
          If last_value_was_invalid Then
            _dots.Add(New GH_QuickGraphDot(pts(0)))
            last_value_was_invalid = False
          End If
        End If

      Next

      ' The trailing run becomes a track when it has at least two points; a run that ends the
      ' array gets no closing dot.
      If pts.Count > 1 Then
        _tracks.Add(New GH_QuickGraphTrack(pts.ToArray()))
      End If
    End Sub

    Public ReadOnly Property IsEmpty() As Boolean
      Get
        Return (_tracks.Count = 0) AndAlso (_dots.Count = 0)
      End Get
    End Property
    Public Sub Render(ByVal graphics As Graphics, ByVal thickness As Single, ByVal frame As GH_QuickGraphFrame)
      If IsEmpty = False Then

        ' One pen serves all tracks and is disposed before the dots are drawn. Dots use their own
        ' brushes at one unit larger than the line thickness, so they cover the line ends.
        Dim pen As New Pen(_colour, thickness)
        pen.LineJoin = Drawing2D.LineJoin.Round

        For Each track In _tracks
          track.Render(graphics, pen, frame)
        Next

        pen.Dispose()

        For Each dot In _dots
          dot.Render(graphics, _colour, thickness + 1.0!, frame)
        Next

      End If
    End Sub
    Public Sub RenderTags(ByVal graphics As Graphics, ByVal frame As GH_QuickGraphFrame)
      For t As Integer = 0 To _tracks.Count - 1
        _tracks(t).RenderTags(graphics, frame)
      Next
    End Sub
    ''' <summary>
    ''' Dots count as hit within 4 units of their mapped centre; tracks use their own 3-unit test.
    ''' </summary>
    Public Function IsCoincident(ByVal point As PointF, ByVal frame As GH_QuickGraphFrame) As Boolean
      For Each dot As GH_QuickGraphDot In _dots
        Dim p As PointF = frame.Map(dot.Point)
        If GH_GraphicsUtil.Distance(p, point) < 4 Then Return True
      Next
      For Each track As GH_QuickGraphTrack In _tracks
        If track.IsCoincident(point, frame) Then Return True
      Next
      Return False
    End Function

  End Class

  Public Class GH_QuickGraphTrack
    'Single, continuous line through a series of (X, Y) points.

    Private ReadOnly _points() As PointF
    Private ReadOnly _maximumNormalisedPoint As PointF
    Private ReadOnly _minimumNormalisedPoint As PointF

    ''' <summary>
    ''' A cached reduced copy, built the first time Render needs it and reused on later renders.
    ''' </summary>
    Private _reduction As GH_QuickGraphTrack

    ''' <summary>
    ''' Strict comparisons keep the first point on ties, so for a flat track both hold the first
    ''' point.
    ''' </summary>
    Public Sub New(ByVal points() As PointF)
      _points = points

      Dim Ymin As Single = Single.MaxValue
      Dim Ymax As Single = Single.MinValue

      For i As Integer = 0 To _points.Length - 1
        Dim pt As PointF = _points(i)
        If pt.Y < Ymin Then
          Ymin = pt.Y
          _minimumNormalisedPoint = pt
        End If
        If pt.Y > Ymax Then
          Ymax = pt.Y
          _maximumNormalisedPoint = pt
        End If
      Next
    End Sub

    ''' <summary>
    ''' Keeps the first and last points and averages points 1 and 2, 3 and 4, and so on. Seven
    ''' points (0 to 6) give 0, avg(1,2), avg(3,4), avg(5,6), 6.
    ''' </summary>
    Private Function CreateReduction() As GH_QuickGraphTrack
      If _points.Length <= 2 Then Throw New InvalidOperationException("This track cannot be reduced.")

      Dim new_pts As New List(Of PointF)(_points.Length)

      new_pts.Add(_points(0))

      For i As Integer = 1 To _points.Length - 2 Step 2
        Dim p0 As PointF = _points(i + 0)
        Dim p1 As PointF = _points(i + 1)

        Dim new_point As New PointF(0.5! * p0.X + 0.5! * p1.X, 0.5! * p0.Y + 0.5! * p1.Y)

        new_pts.Add(new_point)
      Next

      new_pts.Add(_points(_points.Length - 1))

      Return New GH_QuickGraphTrack(new_pts.ToArray)
    End Function
    Public Sub Render(ByVal graphics As Graphics, ByVal pen As Pen, ByVal frame As GH_QuickGraphFrame)
      Dim count As Integer = _points.Length - 1
      If count >= 1 Then

        Dim u0 As Single = frame.MapX(_points(0).X)
        Dim u1 As Single = frame.MapX(_points(count).X)

        ' This is the track's horizontal screen extent. The track reduces when that extent is
        ' under 0.9 per segment: 100 segments over 50 units at zoom 1 gives 50 < 90. The reduced
        ' track runs the same test, so halving repeats while the track stays too dense.
        Dim display_size As Single = (u1 - u0) * frame.Zoom

        Dim should_reduce As Boolean = (display_size < (0.9! * count))
        ' Tracks with fewer than five points are never reduced, which keeps CreateReduction clear
        ' of its two-point limit.
        If count < 4 Then should_reduce = False

        If should_reduce Then
          If _reduction Is Nothing Then
            _reduction = CreateReduction()
          End If
          If _reduction IsNot Nothing Then
            _reduction.Render(graphics, pen, frame)
            Return
          End If
        End If

        Dim display_pts(_points.Length - 1) As PointF
        For i As Integer = 0 To display_pts.Length - 1
          display_pts(i) = New PointF(frame.MapX(_points(i).X), frame.MapY(_points(i).Y))
        Next
        graphics.DrawLines(pen, display_pts)
      End If
    End Sub
    Public Sub RenderTags(ByVal graphics As Graphics, ByVal frame As GH_QuickGraphFrame)
      Dim count As Integer = _points.Length - 1
      ' A one-point track gets no tags.
      If count = 0 Then Return

      ' Tags show data values, converted back from the normalised extremes through the frame's
      ' range.
      Dim v_max As Double = frame.EvaluateY(_maximumNormalisedPoint.Y)
      Dim v_min As Double = frame.EvaluateY(_minimumNormalisedPoint.Y)

      ' The format keeps one to four decimals: 3 shows as 3.0, and 1.234567 as 1.2346.
      Dim tag_max As String = String.Format("{0:0.0###}", v_max)
      Dim tag_min As String = String.Format("{0:0.0###}", v_min)

      Dim font As Font = GH_FontServer.StandardAdjusted

      Dim p_max As PointF = frame.Map(_maximumNormalisedPoint)
      Dim p_min As PointF = frame.Map(_minimumNormalisedPoint)

      GH_GraphicsUtil.RenderBalloonTag(graphics, tag_max, font, Color.White, Color.Black, p_max, frame.Frame)
      ' A flat track has both extremes at the same point, so only the maximum tag is drawn.
      If p_max <> p_min Then
        GH_GraphicsUtil.RenderBalloonTag(graphics, tag_min, font, Color.White, Color.Black, p_min, frame.Frame)
      End If
    End Sub
    Public Function IsCoincident(ByVal point As PointF, ByVal frame As GH_QuickGraphFrame) As Boolean

      ' The screen point is turned into normalised frame coordinates. The v value is flipped
      ' because MapY counts up from the frame bottom.
      Dim u As Double = (point.X - frame.Frame.Left) / frame.Frame.Width
      Dim v As Double = (point.Y - frame.Frame.Top) / frame.Frame.Height
      v = 1.0 - v
      Dim pt As New Rhino.Geometry.Point3d(u, v, 0)

      For i As Integer = 0 To _points.Length - 2
        Dim A As PointF = _points(i)
        Dim B As PointF = _points(i + 1)

        Dim line As New Rhino.Geometry.Line(A.X, A.Y, 0, B.X, B.Y, 0)
        ' The closest point on the segment itself, not on the infinite line, is found in
        ' normalised space. It is then mapped back to the screen and accepted within 3 units.
        Dim cline_pt As Rhino.Geometry.Point3d = line.ClosestPoint(pt, True)

        Dim test_pt As PointF = New PointF(Convert.ToSingle(cline_pt.X), Convert.ToSingle(cline_pt.Y))
        If GH_GraphicsUtil.Distance(frame.Map(test_pt), point) < 3.0F Then Return True
      Next

      Return False
    End Function

  End Class

  Public Class GH_QuickGraphDot
    'Represents an empty circular data point.

    Private _Point As PointF

    Public Sub New(ByVal point As PointF)
      _Point = point
    End Sub
    Public ReadOnly Property Point() As PointF
      Get
        Return _Point
      End Get
    End Property

    ''' <summary>
    ''' Draws a disc of radius size in the colour, then a translucent white disc of radius size - 2,
    ''' leaving a coloured ring 2 units wide. Size 3 gives diameters 6 and 2.
    ''' </summary>
    Public Sub Render(ByVal graphics As Graphics, ByVal colour As Color, ByVal size As Single, ByVal frame As GH_QuickGraphFrame)
      Dim loc As PointF = frame.Map(Point)

      Dim rc0 As New RectangleF(loc, SizeF.Empty)
      Dim rc1 As RectangleF = rc0
      Dim rc2 As RectangleF = rc0

      rc1.Inflate(size - 0.0!, size - 0.0!)
      rc2.Inflate(size - 2.0!, size - 2.0!)

      Dim brush0 As New SolidBrush(colour)
      Dim brush1 As New SolidBrush(Color.FromArgb(150, Color.White))

      graphics.FillEllipse(brush0, rc1)
      graphics.FillEllipse(brush1, rc2)

      brush0.Dispose()
      brush1.Dispose()
    End Sub

  End Class

  Public Class GH_QuickGraphFrame
    'Used to represent the graphics coordinate frame as well as the data-view
    'portion inside the cage.

    Private _Zoom As Single
    Private _Frame As RectangleF
    Private _Minimum As Double
    Private _Maximum As Double

    Public Sub New(ByVal frame As RectangleF, ByVal zoom As Single, ByVal min As Double, ByVal max As Double)
      _Frame = frame
      _Zoom = zoom
      _Minimum = min
      _Maximum = max
    End Sub

    Public ReadOnly Property Zoom() As Single
      Get
        Return _Zoom
      End Get
    End Property
    Public ReadOnly Property Frame() As RectangleF
      Get
        Return _Frame
      End Get
    End Property
    Public ReadOnly Property Minimum() As Double
      Get
        Return _Minimum
      End Get
    End Property
    Public ReadOnly Property Maximum() As Double
      Get
        Return _Maximum
      End Get
    End Property

    ''' <summary>
    ''' Normalised 0 maps to the frame's left edge and 1 to its right; with X 10 and width 200, 0.5
    ''' gives 110.
    ''' </summary>
    Public Function MapX(ByVal parameter As Single) As Single
      Return (Frame.X + parameter * Frame.Width)
    End Function
    ''' <summary>
    ''' The Y axis is flipped: 0 maps to the frame bottom and 1 to its top.
    ''' </summary>
    Public Function MapY(ByVal parameter As Single) As Single
      Return (Frame.Bottom - parameter * Frame.Height)
    End Function
    Public Function Map(ByVal point As PointF) As PointF
      Return New PointF(MapX(point.X), MapY(point.Y))
    End Function
    ''' <summary>
    ''' Maps normalised values linearly to data values: with a range of 0 to 10, 0.25 gives 2.5.
    ''' UnevaluateY below is its inverse.
    ''' </summary>
    Public Function EvaluateY(ByVal normalisedParameter As Single) As Double
      Return Minimum + (normalisedParameter * (Maximum - Minimum))
    End Function
    Public Function UnevaluateY(ByVal normalisedParameter As Double) As Single
      Return Convert.ToSingle((normalisedParameter - Minimum) / (Maximum - Minimum))
    End Function

  End Class

End Namespace
