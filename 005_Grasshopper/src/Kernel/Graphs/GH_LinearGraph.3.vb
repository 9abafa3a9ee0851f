' Models a straight-line distribution, ValueAt(t) = A*t + B, whose line is also held as two grip
' points (x0,y0) and (x1,y1). UpdateEquation derives A and B from the current grip positions. The
' proxy's Slope and Intercept setters work the other way, through SetFromParameters, which moves
' the points onto the new line and rebuilds the grips. A NaN slope stands for a vertical line and
' makes the graph invalid, so only a guide line is drawn. Write and Read store the points and the
' coefficients side by side.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports System.ComponentModel


Namespace Grasshopper.Kernel.Graphs

  Public Class GH_LinearGraph
    Inherits GH_AbstractGraph

    Public Class GH_LinearGraphProxy
      Inherits GH_GraphProxyObject(Of GH_LinearGraph)

      Public Sub New(ByVal n_owner As GH_LinearGraph)
        MyBase.New(n_owner)
      End Sub

      <Category("Equation"), Description("The slope (or gradient) of the equation")>
      Public Property Slope As Double
        Get
          ' The property grid shows the slope rounded to 8 decimals, while the stored coefficient
          ' keeps full precision.
          Return Math.Round(Owner.A, 8)
        End Get
        Set(ByVal value As Double)
          ' The current intercept is kept, and the grips are moved onto the new line.
          Owner.SetFromParameters(value, Owner.B)
          Owner.OnGraphChanged(False)
        End Set
      End Property

      <Category("Equation"), Description("The y-intercept of the equation")>
      Public Property Intercept() As Double
        Get
          Return Math.Round(Owner.B, 8)
        End Get
        Set(ByVal value As Double)
          Owner.SetFromParameters(Owner.A, value)
          Owner.OnGraphChanged(False)
        End Set
      End Property

    End Class

    ''' <summary>
    ''' Both default grips lie on the default line y = t.
    ''' </summary>
    Public Sub New()
      MyBase.New("Linear", "Linear distribution")
      A = 1.0
      B = 0.0
      x0 = 0.25
      y0 = 0.25
      x1 = 0.75
      y1 = 0.75
    End Sub
    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Return New GH_LinearGraph() With {
        .A = Me.A,
        .B = Me.B,
        .x0 = Me.x0,
        .y0 = Me.y0,
        .x1 = Me.x1,
        .y1 = Me.y1}

    End Function
    Public Overrides Function EmitProxyObject() As IGH_GraphProxyObject
      Return New GH_LinearGraphProxy(Me)
    End Function

    Public Sub SetFromParameters(ByVal nA As Double, ByVal nB As Double)

      ' A NaN slope is stored and leaves the grips where they are. A NaN intercept with a real
      ' slope is replaced by 0.
      A = nA : B = nB : If Double.IsNaN(nA) Then Return
      If Double.IsNaN(nB) Then nB = 0.0 : B = 0.0

      ' Passing False to ClosestPoint projects onto the unbounded line. For example, with A=2 and
      ' B=0, the grip (0.25,0.25) lands at (0.15,0.3).
      Dim law As New Line(New Point3d(0.0, B, 0.0), New Point3d(1.0, A + B, 0.0))
      Dim Pt0 As Point3d = law.ClosestPoint(New Point3d(x0, y0, 0.0), False)
      Dim Pt1 As Point3d = law.ClosestPoint(New Point3d(x1, y1, 0.0), False)
      ' If both grips land on the same point, they go to the line's defining points instead.
      If Pt0.DistanceTo(Pt1) = 0.0 Then Pt0 = law.From : Pt1 = law.To

      x0 = Pt0.X : y0 = Pt0.Y
      x1 = Pt1.X : y1 = Pt1.Y

      CreateGrips()


    End Sub

    Public Overrides Function ValueAt(ByVal t As Double) As Double
      If Double.IsNaN(A) Then Return Double.NaN
      Return (A * t) + B
    End Function

    ''' <summary>
    ''' The order matters, because UpdateEquation reads Grips(0) and Grips(1) as the first and
    ''' second point.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
      ClearGrips()

      AddGrip(New GH_GraphGrip(x0, y0))
      AddGrip(New GH_GraphGrip(x1, y1))
    End Sub
    Protected Overrides Sub UpdateEquation()
      x0 = Grips(0).X
      y0 = Grips(0).Y
      x1 = Grips(1).X
      y1 = Grips(1).Y

      Dim dX As Double = x1 - x0
      Dim dY As Double = y1 - y0

      ' Coincident grips give a horizontal line through y0. Grips that share x but differ in y
      ' give a vertical line, marked as NaN. For example, (0.2,0.1) and (0.6,0.9) give A = 0.8/0.4
      ' = 2 and B = 0.1 - 0.2*2 = -0.3.
      If dX = 0.0 Then
        If dY = 0.0 Then
          A = 0.0 : B = y0
        Else
          A = Double.NaN : B = Double.NaN
        End If
      Else
        A = dY / dX
        B = y0 - (x0 * A)
      End If

    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Not Double.IsNaN(A)
      End Get
    End Property

    Public Overrides Function GDI_GraphPath(reg As RectangleF) As PointF()

      ' With a zero slope, the path runs from x=0 to x=1 at the grip heights. Otherwise the grip
      ' segment, or the unit segment from (0,B) if the grips coincide, is stretched about its
      ' midpoint to length 3.
      If Double.IsNaN(A) Then Return Nothing
      If A = 0.0 Then
        Return New PointF() {
          New PointF(0.0F, CSng(y0)),
          New PointF(1.0F, CSng(y1))}
      Else
        Dim _Grip0 As Point3d = New Point3d(x0, y0, 0.0)
        Dim _Grip1 As Point3d = New Point3d(x1, y1, 0.0)
        Dim _test_line As Line = New Line(_Grip0, _Grip1)
        If _test_line.Length = 0.0 Then _test_line = New Line(New Point3d(0.0, B, 0.0), New Point3d(1.0, A + B, 0.0))
        Dim _mid_point As Point3d = _test_line.PointAt(0.5)
        Dim _scale_fac As Double = 3.0 / _test_line.Length
        Dim _xform As Transform = Rhino.Geometry.Transform.Scale(_mid_point, _scale_fac)
        _test_line.Transform(_xform)
        Dim PR0 As PointF = New PointF(CSng(_test_line.From.X), CSng(_test_line.From.Y))
        Dim PR1 As PointF = New PointF(CSng(_test_line.To.X), CSng(_test_line.To.Y))
        Return New PointF() {
          PR0,
          PR1}
      End If
    End Function

    Public Overrides Function Draw_PreRenderGraph(ByVal g As Graphics, ByVal cnt As GH_GraphContainer) As GH_GraphDrawInstruction
      ' A vertical line cannot be drawn as a function, so only a guide is drawn at x0 and the
      ' normal graph drawing is skipped.
      If Not Me.IsValid Then
        Dim pn As Pen = GH_GraphContainer.Render_GuidePen()
        Dim X As Integer = Convert.ToInt32(cnt.ToRegionBox_x(x0))
        g.DrawLine(pn, X, cnt.Region.Top, X, cnt.Region.Bottom)
        pn.Dispose()
        Return GH_GraphDrawInstruction.skip

      End If

      Return GH_GraphDrawInstruction.none
    End Function

    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{71629651-0343-46d7-AC9E-D6041F9FE66B}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Linear_16x16
      End Get
    End Property
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetDouble("x0", x0)
      writer.SetDouble("y0", y0)
      writer.SetDouble("x1", x1)
      writer.SetDouble("y1", y1)
      writer.SetDouble("A", A)
      writer.SetDouble("B", B)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' The coefficients are read as stored and not recomputed from the points. The grips are then
      ' rebuilt from the points.
      ClearGrips()
      x0 = reader.GetDouble("x0")
      y0 = reader.GetDouble("y0")
      x1 = reader.GetDouble("x1")
      y1 = reader.GetDouble("y1")
      A = reader.GetDouble("A")
      B = reader.GetDouble("B")
      CreateGrips()
      Return True
    End Function

  End Class
End Namespace
