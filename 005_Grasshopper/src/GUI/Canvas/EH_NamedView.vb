' Stores a named view of the canvas as a zoom factor and an anchor point, and serialises both
' through the GH_IO reader and writer. IsTargetAnchor picks what the anchor means: either the
' viewport's integer target offset, or the canvas point that should sit in the middle of the
' control. LoadViewFromViewport captures a view from a viewport. SetToViewport applies it at once,
' and SetToViewportSmooth animates towards it by blocking the calling thread. The smooth path
' raises SmoothFrame once per redrawn frame.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
Public Class EH_NamedView
  Implements GH_IO.GH_ISerializable

  Protected m_Point As New System.Drawing.PointF
  Protected m_Zoom As Single
  Protected m_Name As String
  Protected m_TargetAnchor As Boolean

  ''' <summary>
  ''' Zoom defaults to 1, and the anchor is read as a viewport target unless bTargetAnchor is False.
  ''' </summary>
  Public Sub New(ByVal nName As String, ByVal nPoint As PointF, Optional ByVal nZoom As Single = 1, Optional ByVal bTargetAnchor As Boolean = True)
    Me.m_Name = nName
    Me.m_Point = nPoint
    Me.m_Zoom = nZoom
    Me.m_TargetAnchor = bTargetAnchor
  End Sub

#Region " Public Interface "
  Public Property Name() As String
    Get
      Return m_Name
    End Get
    Set(ByVal value As String)
      m_Name = value
    End Set
  End Property

  Public Property Zoom() As Single
    Get
      Return m_Zoom
    End Get
    Set(ByVal value As Single)
      m_Zoom = value
    End Set
  End Property

  Public Property Anchor() As System.Drawing.PointF
    Get
      Return m_Point
    End Get
    Set(ByVal value As System.Drawing.PointF)
      m_Point = value
    End Set
  End Property
  ''' <summary>
  ''' Rounds the float anchor with Convert.ToInt32, which rounds halves to even, so an X of 2.5
  ''' becomes 2 and 3.5 becomes 4.
  ''' </summary>
  Public ReadOnly Property AnchorPoint() As System.Drawing.Point
    Get
      Return New Point(Convert.ToInt32(m_Point.X), Convert.ToInt32(m_Point.Y))
    End Get
  End Property
  Public Property IsTargetAnchor() As Boolean
    Get
      Return m_TargetAnchor
    End Get
    Set(ByVal value As Boolean)
      m_TargetAnchor = value
    End Set
  End Property

  Public Sub LoadViewFromViewport(ByVal vp As EH_Viewport, ByVal bUseTarget As Boolean)
    Me.Zoom = vp.Zoom
    If bUseTarget Then
      Me.IsTargetAnchor = True
      Me.Anchor = vp.Target
    Else
      Me.IsTargetAnchor = False
      ' In this mode the anchor is a canvas coordinate, so restoring it recentres the view on that
      ' point at whatever size the control has.
      Me.Anchor = vp.CanvasMidPoint
    End If
  End Sub
  Public Sub SetToViewport(ByVal cv As EH_Canvas)
    Me.SetToViewport(cv.Viewport)
    cv.Regen()
  End Sub
  Public Sub SetToViewport(ByVal vp As EH_Viewport)
    vp.Zoom = Me.Zoom
    If Me.IsTargetAnchor Then
      ' Target mode stores the screen offset directly, so the restored view depends on the control
      ' size, unlike the midpoint mode.
      vp.Tx = Me.AnchorPoint.X
      vp.Ty = Me.AnchorPoint.Y
    Else
      vp.CanvasMidPoint = Me.Anchor
    End If
    vp.ComputeProjection()
  End Sub

  ''' <summary>
  ''' Time-based: the animation lasts length milliseconds of wall-clock time whatever the frame
  ''' rate. With a length of zero or less, the loop exits at once and the final view is applied
  ''' directly.
  ''' </summary>
  Public Sub SetToViewportSmooth(ByVal cv As EH_Canvas, Optional ByVal length As Integer = 500)
    Dim Stime = DateTime.Now
    Dim cx0 As Single = cv.Viewport.CanvasMidPoint.X
    Dim cy0 As Single = cv.Viewport.CanvasMidPoint.Y
    Dim expz0 As Single = cv.Viewport.Zoom
    Dim endMid As PointF = Me.Anchor
    ' The animation interpolates canvas midpoints, so a target anchor is turned into its midpoint
    ' by applying the view briefly, reading the result, and then putting back the starting zoom
    ' and midpoint.
    If Me.IsTargetAnchor Then
      Me.SetToViewport(cv.Viewport)
      endMid = cv.Viewport.CanvasMidPoint
      cv.Viewport.Zoom = expz0
      cv.Viewport.CanvasMidPoint = New PointF(cx0, cy0)
      cv.Viewport.ComputeProjection()
    End If

    While True
      Dim df As TimeSpan = DateTime.Now - Stime
      If df.TotalMilliseconds >= length Then Exit While

      Dim t As Single = Convert.ToSingle(df.TotalMilliseconds / length)
      ' Cosine easing maps linear progress into 0..1 so that motion starts and ends slowly. For
      ' example, 0.25 becomes about 0.146, and 0.5 stays 0.5.
      t = Convert.ToSingle(-0.5 * Math.Cos(t * Math.PI) + 0.5)
      Dim cx As Single = Me.BlendSingle(cx0, endMid.X, t)
      Dim cy As Single = Me.BlendSingle(cy0, endMid.Y, t)
      Dim expz As Single = Me.BlendSingleExponential(expz0, Me.Zoom, t)

      cv.Viewport.CanvasMidPoint = New PointF(cx, cy)
      cv.Viewport.Zoom = expz
      cv.Viewport.ComputeProjection()
      cv.Regen()

      RaiseEvent SmoothFrame(Me, cv)
    End While

    ' Sets the exact end state after the loop, because the last frame usually lands short of t =
    ' 1.
    cv.Viewport.Zoom = Me.Zoom
    cv.Viewport.CanvasMidPoint = endMid
    cv.Viewport.ComputeProjection()
    ' Applies the target again so that the final target equals the stored, rounded anchor rather
    ' than one recomputed from the midpoint.
    If Me.IsTargetAnchor Then Me.SetToViewport(cv.Viewport)
    cv.Regen()

  End Sub

  Public Event SmoothFrame(sender As EH_NamedView, canvas As EH_Canvas)
#End Region

  Private Function BlendInteger(ByVal A As Integer, ByVal B As Integer, ByVal Weight As Single) As Integer
    Return Convert.ToInt32(A + Weight * (B - A))
  End Function
  Private Function BlendSingle(ByVal A As Single, ByVal B As Single, ByVal Weight As Single) As Single
    Return A + Weight * (B - A)
  End Function
  ''' <summary>
  ''' Blends the reciprocals, giving harmonic interpolation of zoom. For A = 1, B = 2 and t = 0.5,
  ''' the inverse is 0.75 and the result is about 1.333.
  ''' </summary>
  Private Function BlendSingleExponential(ByVal A As Single, ByVal B As Single, ByVal t As Single) As Single
    Dim invA As Single = 1.0F / A
    Dim invB As Single = 1.0F / B
    Dim invT As Single = (1.0F - t) * invA + t * invB
    Return 1.0F / invT
  End Function

#Region " Serialization "
  ''' <summary>
  ''' The key strings here must match those in Read exactly.
  ''' </summary>
  Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
    writer.SetString("Name", Me.Name)
    writer.SetSingle("Zoom", Me.Zoom)
    writer.SetDrawingPointF("Anchor", Me.Anchor)
    writer.SetBoolean("AnchorIsTarget", Me.IsTargetAnchor)
    Return True
  End Function

  ''' <summary>
  ''' Always reports success, and each value is stored through its property setter.
  ''' </summary>
  Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
    Me.Name = reader.GetString("Name")
    Me.Zoom = reader.GetSingle("Zoom")
    Me.Anchor = reader.GetDrawingPointF("Anchor")
    Me.IsTargetAnchor = reader.GetBoolean("AnchorIsTarget")
    Return True
  End Function
#End Region
End Class
End Namespace
