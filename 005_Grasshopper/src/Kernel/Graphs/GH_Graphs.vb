' Three curve graph types share the GH_AbstractGraph machinery. Each one duplicates itself through
' CreateDerivedDuplicate and CopyFrom, reports its own type id and icon, and leaves reading and
' writing to the base. The Bezier graph rebuilds a curve on every call and samples it both for the
' screen path and for values. The conic graph turns grip 0's height into the weight of a rational
' degree-2 curve between grips 0 and 1. The Gaussian graph evaluates a bell formula from grip 0's
' X and two heights, and keeps grips 0 and 1 coupled when either moves.
#Region "Usings"
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino.Geometry
Imports System.Drawing.Drawing2D
Imports GH_IO.Serialization
Imports System.Drawing

#End Region

Namespace Grasshopper.Kernel.Graphs
  Public Class GH_BezierGraph : Inherits GH_AbstractGraph

#Region "Constructors"
    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim target As New GH_BezierGraph
      target.CopyFrom(Me)
      Return target
    End Function
#End Region

#Region "Eval Stuff"
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
    End Sub

    Protected Function Curve() As Curve
      ' No curve is cached; each call to GDI_GraphPath or ValueAt builds a new one.
      Dim nc As NurbsCurve = CreateBezierCurve()
      Return nc
    End Function
    Public Overrides Function GDI_GraphPath(ByVal reg As RectangleF) As PointF()
      Dim nc As Curve = Curve()
      Return CurveToPoints(nc, reg, 5, True)
    End Function
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      Dim nc As Curve = Curve()
      ' t is taken as a curve parameter, and the returned value is the curve's Y there; an invalid
      ' point gives 0.
      Dim pt As Point3d = nc.PointAt(t)
      If Not pt.IsValid Then Return 0.0
      Return pt.Y
    End Function
#End Region

#Region "Properties"
    Protected Overrides Sub CreateGrips()
      m_grips.Add(New GH_GraphGrip(False))
    End Sub
    Protected Overrides Sub UpdateEquation()
      ' Do nothing.
    End Sub
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property
#End Region

#Region "Drawing"
    Public Overrides Function Draw_PreRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer, ByVal index As Integer) As GH_GraphDrawInstruction

      Dim reg As RectangleF = cnt.ScreenBounds
      Dim gp As PointF() = cnt.GraphPathGDI
      ' gx and gy are the screen locations GH_GraphGrip.CreateAt gives for the bottom-left and
      ' top-left corners of the screen region; the outline joins each of them to the first point
      ' of the graph path.
      Dim gx As PointF = GH_GraphGrip.CreateAt(Me, 0.0, New PointF(reg.Left, reg.Bottom), cnt.Domain, cnt.Range, cnt.ScreenBounds).ScreenLocation
      Dim gy As PointF = GH_GraphGrip.CreateAt(Me, 0.0, New PointF(reg.Left, reg.Top), cnt.Domain, cnt.Range, cnt.ScreenBounds).ScreenLocation

      Dim gi As New GH_GraphDrawInstruction
      Using gl As GraphicsPath = New GraphicsPath
        gl.AddLines(New PointF() {gx, gp(0)})
        Using gr As GraphicsPath = GH_GraphicsUtil.EggShellPath(gl, 1.0F)
          gr.AddLines(New PointF() {gy, gp(0)})

          ' Outline and fill get separate clones because gr is disposed when its Using block ends.
          gi.OutlinePath = gr.Clone
          gi.Outline = gi.OutlinePath
          gi.OutlinePen_Feint = New Pen(GH_GraphicsUtil.OutlineColour(Color.White, 255), 2.0F)
          gi.OutlinePen_Faint = New Pen(GH_GraphicsUtil.OutlineColour(Color.White, 148), 2.0F)
          gi.OutlinePen_Medium = New Pen(GH_GraphicsUtil.OutlineColour(Color.White, 255), 2.0F)

          gi.FillPath = gr.Clone
          gi.Fill = gi.FillPath
          gi.FillBrush_Feint = New SolidBrush(Color.FromArgb(20, 240, 240, 240))
          gi.FillBrush_Faint = New SolidBrush(Color.FromArgb(75, 255, 255, 255))
          gi.FillBrush_Medium = New SolidBrush(Color.FromArgb(100, 255, 255, 255))
        End Using
      End Using

      Return gi

    End Function
#End Region

#Region "I.O."
    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{D492107C-B141-4125-B3AD-CF113D4949B1}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.e_curveBezier
      End Get
    End Property
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class

  Public Class GH_ConicGraph : Inherits GH_AbstractGraph

#Region "Constructors"
    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim target As New GH_ConicGraph
      target.CopyFrom(Me)
      Return target
    End Function
#End Region

#Region "Eval Stuff"
    Protected Overrides Sub CreateGrips()
      MyBase.CreateGrips()

      m_grips.Add(New GH_GraphGrip(False))
      m_grips.Add(New GH_GraphGrip(False))
      m_grips.Add(New GH_GraphGrip(False))
      m_grips.Add(New GH_GraphGrip(False))

      MoveGrip(0, 0.0, -1.0)
      MoveGrip(1, 1.0, +1.0)
      MoveGrip(2, 2.0, -1.0)
      MoveGrip(3, 3.0, +1.0)
    End Sub

    Protected Sub DestroyCurve()
      ' Do nothing.
    End Sub
    Protected Function Curve() As NurbsCurve
      Return FitConic(New Point3d(GripAt(0).X, GripAt(0).Y, 0.0))
    End Function
    Protected Function FitConic(ByVal S As Point3d) As NurbsCurve

      ' Grip 0's Y, shifted up by 1 and clamped to [0, 1], becomes the weight: Y = -0.4 gives 0.6,
      ' any Y at or below -1 gives 0, and any Y at or above 0 gives 1.
      Dim w As Double = Math.Max(0.0, Math.Min(1.0, S.Y + 1.0))
      Dim rc As NurbsCurve = MakeConic(w)

      Return rc
    End Function
    Protected Function MakeConic(ByVal w As Double) As NurbsCurve
      ' The middle control point sits on the X axis at 0.5·w, so w = 0.6 puts it at (0.3, 0).
      Dim C As New Point3d(0.5 - 0.5 * (1.0 - w), 0.0, 0.0)

      Dim P As Polyline = New Polyline
      P.Add(GripAt(0).PointAt)
      P.Add(C)
      P.Add(GripAt(1).PointAt)

      ' A degree-2 curve on the three points is made first; then its middle control point is reset
      ' with weight w, making the curve rational.
      Dim rc As NurbsCurve = NurbsCurve.Create(False, 2, P)
      rc.Points.SetPoint(1, C, w)

      Return rc
    End Function

    Public Overrides Function GDI_GraphPath(ByVal reg As RectangleF) As PointF()
      Dim C As NurbsCurve = Curve()
      Return CurveToPoints(C, reg, 5, True)
    End Function
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      Return 0
    End Function
#End Region

#Region "Properties"
    Protected Overrides Sub UpdateEquation()
    End Sub
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property
#End Region

#Region "I.O."
    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{FDF77FA5-9076-416f-9F0D-DD3B2CFBC018}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.e_curveConic
      End Get
    End Property
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class

  Public Class GH_GaussianGraph : Inherits GH_AbstractGraph

#Region "Constructors"
    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim target As New GH_GaussianGraph
      target.CopyFrom(Me)
      Return target
    End Function
#End Region

#Region "Eval Stuff"
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      ' A is grip 0's distance from the Y axis, and B is the first height. C is a width factor
      ' that runs from 10.0 when Height(1) is 0 down to 0.01 when Height(1) is 1.
      Dim A As Double = Math.Abs(GripAt(0).X)
      Dim B As Double = Height(0)
      Dim C As Double = 0.01 + 9.99 * (1.0 - Height(1))
      ' Maps t from [0, 1] onto [-A, A]; with A = 2, t = 0.75 gives X = 1.
      Dim X As Double = (t * 2.0 - 1.0) * A

      ' The bell is negated and peaks at -B where X = 0; with C = 2 and X = 1 the exponent is -1,
      ' giving about -0.368·B.
      Dim rc As Double = -B * System.Math.E ^ (-0.5 * C * X ^ 2)
      Return rc
    End Function

    Protected Overrides Sub CreateGrips()
      MyBase.CreateGrips()

      ' The count taken before adding fixes the indices of the two new grips, which are then
      ' placed at (-1, -1) and (+1, +1) whatever the base created.
      Dim i As Integer = m_grips.Count

      m_grips.Add(New GH_GraphGrip(False))
      m_grips.Add(New GH_GraphGrip(False))

      MoveGrip(i + 0, -1.0, -1.0)
      MoveGrip(i + 1, +1.0, +1.0)
    End Sub

    Protected Overrides Sub UpdateEquation()
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property

    Protected Overrides Sub Internal_GripChanged(ByVal grip As GH_GraphGrip, ByVal bIntermediate As Boolean)
      ' Moving grip 0 rewrites grip 1's X as (X1 + 1)·X0 − 1: with X1 = 1 and grip 0 dragged to X0
      ' = 0.5, grip 1 lands on 0.
      If grip Is m_grips.Item(0) Then
        Dim g As GH_GraphGrip = m_grips.Item(1)
        g.X = (g.X + 1.0) * grip.X + (-1.0)
      ElseIf grip Is m_grips.Item(1) Then
        Dim g As GH_GraphGrip = m_grips.Item(0)
        ' Moving grip 1 rewrites grip 0's X as (X0 − 1) / X1 − 1; when X1 is 0, floating division
        ' yields an infinite or NaN value rather than an exception.
        g.X = (g.X - 1.0) / grip.X + (-1.0)
      End If
    End Sub
#End Region

#Region "I.O."
    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{17EFD0D7-B6BC-4b99-A9AD-1D0BAD132E06}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.e_curveGauss
      End Get
    End Property
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class

End Namespace
