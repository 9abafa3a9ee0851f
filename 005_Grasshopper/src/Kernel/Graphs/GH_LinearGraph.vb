' Models a straight-line graph y = A*t + B that the user shapes with two grips, or by typing a
' slope and intercept into the nested proxy. When a grip is dragged, UpdateEquation reads both
' grips back into x0..y1 and derives A and B from them. When a coefficient is typed,
' SetFromParameters projects the stored grip points onto the new line and rebuilds the grips. A
' NaN slope marks a vertical line: ValueAt then yields NaN, IsValid is false, and only a vertical
' guide at x0 is drawn.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.BehaviorEngine
Imports Grasshopper.Kernel.Types
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Graphs

  Public Class GH_LinearGraph
    Inherits GH_AbstractGraph

    ''' <summary>
    ''' Edits the graph's equation coefficients, shown rounded to 8 decimals. Each setter keeps the
    ''' other coefficient unchanged, routes through SetFromParameters and then raises
    ''' OnGraphChanged(False).
    ''' </summary>
    Public Class GH_LinearGraphProxy
      Inherits GH_GraphProxyObject(Of GH_LinearGraph)

      Public Sub New(ByVal n_owner As GH_LinearGraph)
        MyBase.New(n_owner)
      End Sub

      <Category("Equation"), Description("The slope (or gradient) of the equation")>
      Public Property Slope() As Double
        Get
          Return Math.Round(Owner.A, 8)
        End Get
        Set(ByVal value As Double)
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
    ''' A is the slope and B the intercept. The defaults give y = t, which is the line through the
    ''' default grip points (0.25,0.25) and (0.75,0.75).
    ''' </summary>
    Private A As Double = 1.0
    Private B As Double = 0.0
    Private x0 As Double = 0.25
    Private y0 As Double = 0.25
    Private x1 As Double = 0.75
    Private y1 As Double = 0.75

    Public Sub New()
      MyBase.New("Linear", "Linear distribution")
    End Sub

    Protected Overloads Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph

      Dim dup As New GH_LinearGraph()

      dup.A = A
      dup.B = B
      dup.x0 = Me.x0
      dup.y0 = Me.y0
      dup.x1 = Me.x1
      dup.y1 = Me.y1

      Return dup

    End Function
    Public Overrides Function EmitProxyObject() As IGH_GraphProxyObject
      Return New GH_LinearGraphProxy(Me)
    End Function

    ''' <summary>
    ''' Stores the coefficients before validating them. A NaN slope exits early and leaves the grip
    ''' coordinates untouched. A NaN intercept is replaced by 0 so that the line can still be built.
    ''' </summary>
    Public Sub SetFromParameters(ByVal nA As Double, ByVal nB As Double)

      A = nA : B = nB

      If Double.IsNaN(nA) Then Exit Sub
      If Double.IsNaN(nB) Then nB = 0.0 : B = 0.0

      ' The line runs from (0,B) to (1,A+B). ClosestPoint with False projects onto the unbounded
      ' line, so grips may land outside [0,1]. Example: with A=2 and B=0, the grip (0.25,0.25)
      ' projects to (0.15,0.3) and the grip (0.75,0.75) projects to (0.45,0.9).
      Dim L As New Rhino.Geometry.Line(New Point3d(0, B, 0), New Point3d(1.0, A + B, 0.0))
      Dim P0 As Point3d = L.ClosestPoint(New Point3d(x0, y0, 0), False)
      Dim P1 As Point3d = L.ClosestPoint(New Point3d(x1, y1, 0), False)
      ' Grips that land on the same point go to the line's defining points instead.
      If P0.DistanceTo(P1) = 0.0 Then P0 = L.From : P1 = L.To

      x0 = P0.X : y0 = P0.Y
      x1 = P1.X : y1 = P1.Y

      ' Grips are rebuilt from the projected coordinates so that the canvas matches the new
      ' equation.
      CreateGrips()
    End Sub
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      If Double.IsNaN(A) Then
        Return Double.NaN
      Else
        Return A * t + B
      End If
    End Function

    Protected Overrides Sub CreateGrips()
      ClearGrips()

      AddGrip(New GH_GraphGrip(x0, y0))
      AddGrip(New GH_GraphGrip(x1, y1))
    End Sub
    ''' <summary>
    ''' Example: grips (0.2,0.1) and (0.6,0.9) give A = 0.8/0.4 = 2 and B = 0.1 - 0.2*2 = -0.3.
    ''' Coincident grips give a horizontal line through y0, while equal x with different y marks the
    ''' line as vertical with NaN.
    ''' </summary>
    Protected Overrides Sub UpdateEquation()

      x0 = Grips(0).X : y0 = Grips(0).Y
      x1 = Grips(1).X : y1 = Grips(1).Y

      Dim Dx As Double = x1 - x0
      Dim Dy As Double = y1 - y0

      If Dx = 0.0 Then
        If Dy = 0.0 Then
          A = 0.0
          B = y0
        Else
          A = Double.NaN
          B = Double.NaN
        End If
      Else
        A = Dy / Dx
        B = y0 - x0 * A
      End If

    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Not Double.IsNaN(A)
      End Get
    End Property

    ''' <summary>
    ''' A vertical line returns Nothing. A zero slope returns a segment from x 0 to 1 at the grip
    ''' heights. Any other slope takes the segment between the grips and scales it about its
    ''' midpoint to length 3, so it overshoots the unit region on both sides. Example: the default
    ''' grips are about 0.707 apart, so the scale factor is about 4.24.
    ''' </summary>
    Public Overrides Function GDI_GraphPath(reg As RectangleF) As PointF()

      If Double.IsNaN(A) Then

        Return Nothing

      ElseIf A = 0.0 Then

        Dim p0 As New PointF(0.0F, Convert.ToSingle(y0))
        Dim p1 As New PointF(1.0F, Convert.ToSingle(y1))
        Return {p0, p1}

      Else

        Dim ln As Line = New Rhino.Geometry.Line(New Point3d(x0, y0, 0), New Point3d(x1, y1, 0))
        Dim sf As Rhino.Geometry.Transform = Rhino.Geometry.Transform.Scale(ln.PointAt(0.5), 3.0 / ln.Length)
        ln.Transform(sf)

        Dim p0 As New PointF(Convert.ToSingle(ln.From.X), Convert.ToSingle(ln.From.Y))
        Dim p1 As New PointF(Convert.ToSingle(ln.To.X), Convert.ToSingle(ln.To.Y))
        Return {p0, p1}

      End If

    End Function

    ''' <summary>
    ''' An invalid (vertical) line cannot be plotted as a function, so a guide is drawn at x0 and
    ''' skip is returned. Valid lines return none and leave the normal rendering to proceed.
    ''' </summary>
    Public Overloads Overrides Function Draw_PreRenderGraph(ByVal g As Graphics, ByVal cnt As GH_GraphContainer) As GH_GraphDrawInstruction

      If Not IsValid Then

        Dim pen As Pen = GH_GraphContainer.Render_GuidePen()
        Dim c_x As Int32 = Convert.ToInt32(cnt.ToRegionBox_x(x0))

        g.DrawLine(pen, c_x, cnt.Region.Top, c_x, cnt.Region.Bottom)

        pen.Dispose()

        Return GH_GraphDrawInstruction.skip

      End If

      Return GH_GraphDrawInstruction.none

    End Function

    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{71629651-0343-46d7-AC9E-D6041F9FE66B}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Linear_16x16
      End Get
    End Property
    ''' <summary>
    ''' Both the grip coordinates and the coefficients are written. Read restores A and B directly
    ''' instead of recomputing them, then rebuilds the grips.
    ''' </summary>
    Public Overloads Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("x0", x0)
      writer.SetDouble("y0", y0)
      writer.SetDouble("x1", x1)
      writer.SetDouble("y1", y1)
      writer.SetDouble("A", A)
      writer.SetDouble("B", B)
      Return True
    End Function
    Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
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
