' Maps between canvas coordinates and control pixels using a uniform zoom and an integer
' translation target, with screen = target + zoom × canvas. The Zoom setter keeps m_ZoomInv in
' step, and every unproject method multiplies by that inverse. Alongside the mapping it keeps
' projection matrices and a cached visible canvas region. Culling and CanvasMidPoint read that
' cached region, so they reflect it as last stored. Wheel zooming, focusing and the unit solvers
' all change or read the same target and zoom.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports RMA.OpenNURBS

Namespace Grasshopper.GUI.Canvas
Partial Public NotInheritable Class EH_Viewport
  Protected m_Target As System.Drawing.Point
  Protected m_Zoom As Single
  Protected m_ZoomInv As Single
  Protected m_Size As System.Drawing.Size
  Protected m_Project As System.Drawing.Drawing2D.Matrix
  Protected m_Unproject As System.Drawing.Drawing2D.Matrix
  Protected m_ClipCache As RectangleF

#Region " Copy and paste "
  ''' <summary>
  ''' Ignores a Nothing source. The matrices are cloned so the two viewports don't share them, and a
  ''' missing source matrix leaves this viewport's own matrix in place.
  ''' </summary>
  Public Sub [Set](ByVal other As EH_Viewport)
    If other Is Nothing Then Exit Sub
    Me.m_Target = other.m_Target
    Me.m_Zoom = other.m_Zoom
    Me.m_ZoomInv = other.m_ZoomInv
    Me.m_Size = other.m_Size
    Me.m_ClipCache = other.m_ClipCache

    If other.m_Project IsNot Nothing Then Me.m_Project = other.m_Project.Clone
    If other.m_Unproject IsNot Nothing Then Me.m_Unproject = other.m_Unproject.Clone
  End Sub
  Public Function Duplicate() As EH_Viewport
    Return New EH_Viewport(Me)
  End Function
#End Region

#Region "Control Box"
  Public Property Width() As Integer
    Get
      Return m_Size.Width
    End Get
    Set(Value As Integer)
      ' Enforces a minimum of 5 pixels, which keeps divisions by Width and Height, as in
      ' TargetRatio, away from zero. The Size setter assigns without this minimum.
      m_Size.Width = Math.Max(Value, 5)
    End Set
  End Property

  Public Property Height() As Integer
    Get
      Return m_Size.Height
    End Get
    Set(Value As Integer)
      m_Size.Height = Math.Max(Value, 5)
    End Set
  End Property
#End Region

#Region "Translation"
  Public Property Tx() As Integer
    Get
      Return m_Target.X
    End Get
    Set(Value As Integer)
      m_Target.X = Value
    End Set
  End Property

  Public Property Ty() As Integer
    Get
      Return m_Target.Y
    End Get
    Set(Value As Integer)
      m_Target.Y = Value
    End Set
  End Property

  Public Property Target() As System.Drawing.Point
    Get
      Return m_Target
    End Get
    Set(Value As System.Drawing.Point)
      m_Target = Value
    End Set
  End Property

  Public Property TargetRatio() As System.Drawing.SizeF
    Get
      ' Gives the target as a fraction of the control size; Tx = 200 with Width = 400 gives 0.5.
      Return New SizeF(Convert.ToSingle(Me.Tx / Me.Width), Convert.ToSingle(Me.Ty / Me.Height))
    End Get
    Set(value As SizeF)
      Me.Target = New Point(Convert.ToInt32(value.Width * Me.Width), Convert.ToInt32(value.Height * Me.Height))
    End Set
  End Property

  Public ReadOnly Property ControlMidPoint() As System.Drawing.PointF
    Get
      Return New PointF(0.5F * Me.Width, 0.5F * Me.Height)
    End Get
  End Property
  Public ReadOnly Property ScreenPort() As System.Drawing.Rectangle
    Get
      Return New Rectangle(0, 0, Me.Width, Me.Height)
    End Get
  End Property

#End Region

#Region "Scaling"
  Public Property CanvasMidPoint() As PointF
    Get
      Dim rgn As RectangleF = Me.VisibleRegion
      Return New PointF(rgn.X + 0.5F * rgn.Width, rgn.Y + 0.5F * rgn.Height)
    End Get
    Set(Value As PointF)
      Dim pf0, pf1 As PointF
      pf1 = Me.ControlMidPoint
      pf0 = Me.ProjectPoint(Value)
      m_Target.X += Convert.ToInt32(pf1.X - pf0.X)
      m_Target.Y += Convert.ToInt32(pf1.Y - pf0.Y)
    End Set
  End Property

  Public Property Zoom() As Single
    Get
      Return m_Zoom
    End Get
    Set(Value As Single)
      m_Zoom = Value
      m_ZoomInv = 1.0F / Value
    End Set
  End Property
  ''' <summary>
  ''' When bAdjustTarget is set, scales the offset from the control midpoint to the target by the
  ''' zoom ratio, so the canvas point under the midpoint stays put. Setting the current zoom again
  ''' does nothing.
  ''' </summary>
  Public WriteOnly Property Zoom(ByVal bAdjustTarget As Boolean) As Single
    Set(value As Single)
      If value = Me.Zoom Then Exit Property

      If bAdjustTarget Then
        Dim rgn As RectangleF = Me.VisibleRegion
        Dim Pt As PointF = Me.ControlMidPoint
        Dim Xf As New On2fVector(Me.Tx - Pt.X, Me.Ty - Pt.Y) : Xf *= (value / m_Zoom)
        Me.Target = New Point(Convert.ToInt32(Pt.X + Xf.x), Convert.ToInt32(Pt.Y + Xf.y))
      End If

      Me.Zoom = value
    End Set
  End Property

  Public ReadOnly Property ZoomInverse() As Single
    Get
      Return m_ZoomInv
    End Get
  End Property

  Public Sub Focus(ByVal Pt As PointF)     'Focuses on a Point through Translation.
    Me.Focus(New Point(Convert.ToInt32(Pt.X), Convert.ToInt32(Pt.Y)))
  End Sub
  ''' <summary>
  ''' Focuses on the centre of the attribute's content box.
  ''' </summary>
  Public Sub Focus(ByVal Attribute As IEH_Attributes)
    Dim left As Single = Attribute.ContentBox.Left
    Dim right As Single = Attribute.ContentBox.Right
    Dim top As Single = Attribute.ContentBox.Top
    Dim bottom As Single = Attribute.ContentBox.Bottom
    Me.Focus(New PointF(0.5F * (left + right), 0.5F * (top + bottom)))
  End Sub
  ''' <summary>
  ''' Focuses on the centre of the union of all the content boxes. An empty list leaves the extremes
  ''' at ±Single.MaxValue, whose sums are 0, so the view focuses on canvas (0,0).
  ''' </summary>
  Public Sub Focus(ByVal Attributes As List(Of IEH_Attributes))
    Dim left As Single = Single.MaxValue
    Dim right As Single = Single.MinValue
    Dim top As Single = Single.MaxValue
    Dim bottom As Single = Single.MinValue
    For Each Att As IEH_Attributes In Attributes
      left = Math.Min(left, Att.ContentBox.Left)
      right = Math.Max(right, Att.ContentBox.Right)
      top = Math.Min(top, Att.ContentBox.Top)
      bottom = Math.Max(bottom, Att.ContentBox.Bottom)
    Next
    Me.Focus(New PointF(0.5F * (left + right), 0.5F * (top + bottom)))
  End Sub
#End Region

#Region "XForm"
  Public Enum EH_Matrix
    Canvas2Screen = 0
    Screen2Canvas = 1
  End Enum
  Public Property Size() As Size
    Get
      Return m_Size
    End Get
    Set(Value As Size)
      m_Size = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns the stored matrix object itself, not a copy.
  ''' </summary>
  Public ReadOnly Property XFormMatrix(Projection As EH_Viewport.EH_Matrix) As Drawing2D.Matrix
    Get
      If Projection = EH_Matrix.Canvas2Screen Then
        Return m_Project
      Else
        Return m_Unproject
      End If
    End Get
  End Property

  Public Sub ApplyProjection(ByVal G As Graphics)
    ' Also sets the rendering origin to the target, which is where canvas (0,0) lands on screen.
    G.Transform = Me.m_Project
    G.RenderingOrigin = New Point(Convert.ToInt32(Me.Target.X), Convert.ToInt32(Me.Target.Y))
  End Sub

  Public Function VisibleRegion() As RectangleF
    Return Me.m_ClipCache
  End Function

#Region "1D forms"
  Public Function ProjectX(ByVal x As Single) As Single
    Return Me.Tx + Me.Zoom * x
  End Function
  Public Function ProjectY(ByVal y As Single) As Single
    Return Me.Ty + Me.Zoom * y
  End Function
  Public Function UnprojectX(ByVal x As Single) As Single
    Return (x - Me.Tx) * Me.ZoomInverse
  End Function
  Public Function UnprojectY(ByVal y As Single) As Single
    Return (y - Me.Ty) * Me.ZoomInverse
  End Function
#End Region

#Region "Point forms"
  Public Function ProjectPoint(ByVal pt As System.Drawing.PointF) As System.Drawing.PointF
    Return New PointF(Me.ProjectX(pt.X), Me.ProjectY(pt.Y))
  End Function
  Public Function UnprojectPoint(ByVal pt As System.Drawing.PointF) As System.Drawing.PointF
    Return New PointF(Me.UnprojectX(pt.X), Me.UnprojectY(pt.Y))
  End Function
#End Region

#Region "Rectangle forms"
  ''' <summary>
  ''' Only the origin is translated; width and height are scaled by zoom alone.
  ''' </summary>
  Public Function ProjectRectangle(ByVal iRec As RectangleF) As RectangleF
    Return New RectangleF(Me.ProjectX(iRec.X), Me.ProjectY(iRec.Y), iRec.Width * Me.Zoom, iRec.Height * Me.Zoom)
  End Function
  Public Function UnprojectRectangle(ByVal iRec As RectangleF) As RectangleF
    Return New RectangleF(Me.UnprojectX(iRec.X), Me.UnprojectY(iRec.Y), iRec.Width * Me.ZoomInverse, iRec.Height * Me.ZoomInverse)
  End Function
#End Region

#Region "Transform forms"
  Public Sub Project(ByRef Pt As System.Drawing.PointF)
    Pt.X = Me.ProjectX(Pt.X)
    Pt.Y = Me.ProjectY(Pt.Y)
  End Sub
  Public Sub Unproject(ByRef Pt As System.Drawing.PointF)
    Pt.X = Me.UnprojectX(Pt.X)
    Pt.Y = Me.UnprojectY(Pt.Y)
  End Sub
#End Region

#End Region

#Region "Culling"
  ''' <summary>
  ''' Tests in canvas coordinates against the cached region, which Margin widens on every side.
  ''' Points on an edge count as visible. The argument is passed ByRef but is not changed.
  ''' </summary>
  Public Function IsVisible(ByRef Pt As PointF, Optional ByVal Margin As Single = 0.0F) As Boolean
    If Pt.X - Margin > m_ClipCache.Right Then Return False
    If Pt.X + Margin < m_ClipCache.Left Then Return False
    If Pt.Y - Margin > m_ClipCache.Bottom Then Return False
    If Pt.Y + Margin < m_ClipCache.Top Then Return False
    Return True
  End Function

  Public Function IsVisible(ByRef Rec As RectangleF, Optional ByVal Margin As Single = 0.0F) As Boolean
    If Rec.Left - Margin > m_ClipCache.Right Then Return False
    If Rec.Right + Margin < m_ClipCache.Left Then Return False
    If Rec.Top - Margin > m_ClipCache.Bottom Then Return False
    If Rec.Bottom + Margin < m_ClipCache.Top Then Return False
    Return True
  End Function

#End Region

#Region "Notches"
  ''' <summary>
  ''' Each 120 units of wheel delta is one notch, rounded half to even, so a delta of 60 gives 0
  ''' notches. Each notch multiplies zoom by 0.8 when zooming out or by 1.25 when zooming in.
  ''' Returns False when the zoom ends up unchanged.
  ''' </summary>
  Public Function DollyZoom(ByVal e As EH_CanvasMouseEvent) As Boolean
    'Exponential zoom changes
    Dim nz As Single
    Dim nx As Single
    Dim nr As Integer = Convert.ToInt32(Math.Abs(e.Delta) / 120)


    nz = Me.Zoom
    nx = 0.8
    For i As Integer = 1 To nr
      If (e.Delta < 0) Then
        nz *= +nx
      Else
        nz *= 1.0F / nx
      End If
    Next

    ' Clamps zoom to the range 0.05 to 10.
    nz = Math.Max(nz, 5.0 / 100)
    nz = Math.Min(nz, 10.0 / 1)


    ' Snaps to 1 when the result is near 1 or crosses 1. Zoom 0.85 with two notches in gives
    ' 1.328, which crosses 1 and so stops at 1.0.
    If nz > 0.9F AndAlso nz < 1.1F Then nz = 1.0
    If nz > 1.0 AndAlso Me.Zoom < 1.0 Then nz = 1.0
    If nz < 1.0 AndAlso Me.Zoom > 1.0 Then nz = 1.0

    If nz = Me.Zoom Then Return False

    ' Scales the cursor-to-target offset by the zoom ratio, so the canvas point under the cursor
    ' stays under it.
    Dim Xf As New On2fVector(Me.Tx - e.ControlX, Me.Ty - e.ControlY) : Xf *= (nz / Me.Zoom)
    Me.Target = New Point(Convert.ToInt32(e.ControlX + Xf.x), Convert.ToInt32(e.ControlY + Xf.y))
    Me.Zoom = nz

    Return True
  End Function
#End Region

#Region "Solvers"
  ''' <summary>
  ''' Takes guide_value in canvas units and tests its on-screen size against pixel bounds. When it
  ''' falls outside, returns the canvas length that projects onto the bound: at zoom 0.5, a guide of
  ''' 4 is 2 pixels, and with a floor of 3 the result is 6.
  ''' </summary>
  Public Function LimitUnit(ByVal guide_value As Single, Optional ByVal no_less_than As Single = Single.MinValue, Optional ByVal no_more_than As Single = Single.MaxValue) As Single
    Dim dc As Single = guide_value * Me.m_Zoom
    If dc < no_less_than Then Return no_less_than * Me.m_ZoomInv Else If dc > no_more_than Then Return no_more_than * Me.m_ZoomInv Else Return guide_value
  End Function
  ''' <summary>
  ''' Converts a screen size to canvas units, then clamps in canvas units: a desired 10 at zoom 2
  ''' gives 5, and bounds of 1 to 4 return 4.
  ''' </summary>
  Public Function SolveUnit(ByVal desired As Single, ByVal no_less_than As Single, ByVal no_more_than As Single) As Single
    Dim dc As Single = desired * Me.m_ZoomInv
    If dc < no_less_than Then Return no_less_than Else If dc > no_more_than Then Return no_more_than Else Return dc
  End Function
#End Region

End Class
End Namespace
