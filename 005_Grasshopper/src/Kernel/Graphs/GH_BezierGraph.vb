' Models a graph function as one cubic Bezier span built from four control points stored as x/y
' pairs. A grip edit goes to UpdateEquation, which drops the cached Rhino curve and copies the
' grip positions back into the fields. Curve then rebuilds the curve lazily on the next drawing or
' evaluation call. ValueAt pins the two ends to the heights of the first and last control points
' and hands every other t to IntersectionEvaluate. Read and Write store the eight coordinates
' under indexed keys, and Read rebuilds the grips afterwards so they match the loaded values.
Option Explicit On
Option Infer On

Imports System
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Graphs
  Public Class GH_BezierGraph : Inherits GH_AbstractGraph

#Region "Fields and Properties"

    ''' <summary>
    ''' Control point coordinates. The defaults put all four points on the diagonal from (0,0) to
    ''' (1,1), so a new graph is the identity line.
    ''' </summary>
    Dim c0_x As Double = 0.0
    Dim c0_y As Double = 0.0
    Dim c1_x As Double = 0.25
    Dim c1_y As Double = 0.25
    Dim c2_x As Double = 0.75
    Dim c2_y As Double = 0.75
    Dim c3_x As Double = 1.0
    Dim c3_y As Double = 1.0
    ''' <summary>
    ''' Lazily built curve. Nothing means Curve must rebuild it, and ClearCaches disposes it
    ''' whenever the control points change.
    ''' </summary>
    Private m_crv As Rhino.Geometry.Curve = Nothing

#End Region

#Region "Construction"
    ''' <summary>
    ''' Copies only the control points. The copy starts with no cached curve and builds its own the
    ''' first time it is used.
    ''' </summary>
    Protected Overrides Function CreateDerivedDuplicate() As Kernel.GH_AbstractGraph
      Dim bezier As New GH_BezierGraph
      bezier.c0_x = Me.c0_x
      bezier.c0_y = Me.c0_y
      bezier.c1_x = Me.c1_x
      bezier.c1_y = Me.c1_y
      bezier.c2_x = Me.c2_x
      bezier.c2_y = Me.c2_y
      bezier.c3_x = Me.c3_x
      bezier.c3_y = Me.c3_y
      Return bezier
    End Function
    Public Sub New()
      MyBase.New("Bezier", "Bezier curve evaluator")
    End Sub

#End Region

#Region "Cache"

    ''' <summary>
    ''' Disposes the Rhino curve before dropping the reference, so its geometry is released now
    ''' rather than left for finalization.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If (m_crv Is Nothing = False) Then
        m_crv.Dispose()
        m_crv = Nothing
      End If
    End Sub

#End Region

#Region "Curve"

    Protected Function Curve() As Rhino.Geometry.Curve

      If (m_crv Is Nothing) Then
        Dim p(3) As Point3d
        p(0) = New Point3d(Me.c0_x, Me.c0_y, 0)
        p(1) = New Point3d(Me.c1_x, Me.c1_y, 0)
        p(2) = New Point3d(Me.c2_x, Me.c2_y, 0)
        p(3) = New Point3d(Me.c3_x, Me.c3_y, 0)
        ' Degree 3 over exactly four points gives a single cubic Bezier span. The z of 0 keeps the
        ' curve in the graph plane.
        m_crv = Rhino.Geometry.Curve.CreateControlPointCurve(p, 3)
      End If

      Return m_crv
    End Function
    Public Overrides Function GDI_GraphPath(reg As System.Drawing.RectangleF) As System.Drawing.PointF()
      Return CurveToPointFArray(Curve, reg)
    End Function

#End Region

#Region "Evaluation"

    ''' <summary>
    ''' Outside the open interval the end heights come straight from the fields, so t = -0.2 gives
    ''' c0_y and t = 1.5 gives c3_y without building the curve.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      If (t <= 0.0) Then Return Me.c0_y
      If (t >= 1.0) Then Return Me.c3_y
      Return IntersectionEvaluate(Curve, t)
    End Function

#End Region

#Region "Grips and stuff"
    Protected Overrides Sub CreateGrips()
      MyBase.ClearGrips()
      ' UpdateEquation reads the grips by index 0 to 3, so they must be added in control point
      ' order. The two end grips get the vertical constraint and the inner two are free.
      MyBase.AddGrip(New GH_GraphGrip(Me.c0_x, Me.c0_y, GH_GripConstraint.vertical))
      MyBase.AddGrip(New GH_GraphGrip(Me.c1_x, Me.c1_y))
      MyBase.AddGrip(New GH_GraphGrip(Me.c2_x, Me.c2_y))
      MyBase.AddGrip(New GH_GraphGrip(Me.c3_x, Me.c3_y, GH_GripConstraint.vertical))
    End Sub
    Protected Overrides Sub UpdateEquation()
      ' The cache is cleared first so that the next Curve call rebuilds from the new grip
      ' positions.
      ClearCaches()
      Me.c0_x = MyBase.Grips.Item(0).X : Me.c0_y = MyBase.Grips.Item(0).Y
      Me.c1_x = MyBase.Grips.Item(1).X : Me.c1_y = MyBase.Grips.Item(1).Y
      Me.c2_x = MyBase.Grips.Item(2).X : Me.c2_y = MyBase.Grips.Item(2).Y
      Me.c3_x = MyBase.Grips.Item(3).X : Me.c3_y = MyBase.Grips.Item(3).Y
    End Sub
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Function Draw_PreRenderGrip(ByVal g As Graphics, ByVal cnt As GH_GraphContainer, ByVal index As Integer) As GH_GraphDrawInstruction
      ' Only the pass for grip 0 draws, and it draws both handle lines, grip 0 to 1 and grip 2 to
      ' 3. The guides therefore appear once per render rather than four times.
      If (index <> 0) Then Return GH_GraphDrawInstruction.none
      Dim pen_0 As Pen = GH_GraphContainer.Render_GuidePen()
      Dim ptg0 As PointF = cnt.ToRegionBox(MyBase.Grips.Item(0).Point)
      Dim ptg1 As PointF = cnt.ToRegionBox(MyBase.Grips.Item(1).Point)
      Dim ptg2 As PointF = cnt.ToRegionBox(MyBase.Grips.Item(2).Point)
      Dim ptg3 As PointF = cnt.ToRegionBox(MyBase.Grips.Item(3).Point)
      g.DrawLine(pen_0, ptg0, ptg1)
      g.DrawLine(pen_0, ptg2, ptg3)
      pen_0.Dispose()
      Return GH_GraphDrawInstruction.none
    End Function
#End Region

#Region "IO"

    Public Overrides ReadOnly Property GraphTypeID As System.Guid
      Get
        Return New Guid("{7026A6D2-9B94-4314-B6D3-6850EFF942FE}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Bezier_16x16
      End Get
    End Property

    ''' <summary>
    ''' Each coordinate goes under key cpx or cpy together with its control point index, giving four
    ''' entries per key.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("cpx", 0, Me.c0_x)
      writer.SetDouble("cpy", 0, Me.c0_y)
      writer.SetDouble("cpx", 1, Me.c1_x)
      writer.SetDouble("cpy", 1, Me.c1_y)
      writer.SetDouble("cpx", 2, Me.c2_x)
      writer.SetDouble("cpy", 2, Me.c2_y)
      writer.SetDouble("cpx", 3, Me.c3_x)
      writer.SetDouble("cpy", 3, Me.c3_y)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Grips and the cached curve are cleared before the fields change, and the grips are rebuilt
      ' last from the loaded values.
      MyBase.ClearGrips()
      Me.ClearCaches()
      Me.c0_x = reader.GetDouble("cpx", 0)
      Me.c0_y = reader.GetDouble("cpy", 0)
      Me.c1_x = reader.GetDouble("cpx", 1)
      Me.c1_y = reader.GetDouble("cpy", 1)
      Me.c2_x = reader.GetDouble("cpx", 2)
      Me.c2_y = reader.GetDouble("cpy", 2)
      Me.c3_x = reader.GetDouble("cpx", 3)
      Me.c3_y = reader.GetDouble("cpy", 3)
      Me.CreateGrips()
      Return True
    End Function

#End Region

  End Class
End Namespace
