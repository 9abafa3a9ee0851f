' Holds a graph mapping as a cubic Bezier curve whose four control points are stored as eight
' doubles. CreateGrips builds the editing grips from those doubles, and UpdateEquation copies
' edited grip positions back after clearing the cached curve. Read restores the doubles and then
' rebuilds the grips, so grip indices 0 to 3 must stay matched to control points 0 to 3
' everywhere. ValueAt clamps input outside the unit range to the end heights and otherwise
' intersects the curve.
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Graphs
  Public Class GH_BezierGraph
    Inherits GH_AbstractGraph

#Region " Members "
    ''' <summary>
    ''' Control point coordinates in grip order, with points 0 and 3 as the curve ends; these are
    ''' the only persisted state.
    ''' </summary>
    Private c0_x, c0_y, c1_x, c1_y, c2_x, c2_y, c3_x, c3_y As Double
#End Region
#Region " Constructor "
    Public Sub New()
      MyBase.New("Bezier", "Bezier curve evaluator")

      ' All four defaults lie on y = x, so a new graph is a straight diagonal that maps each input
      ' in 0 to 1 to itself.
      c0_x = 0.0 : c0_y = 0.0
      c1_x = 0.25 : c1_y = 0.25
      c2_x = 0.75 : c2_y = 0.75
      c3_x = 1.0 : c3_y = 1.0
    End Sub

    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim ghb As New GH_BezierGraph
      ghb.c0_x = Me.c0_x
      ghb.c0_y = Me.c0_y
      ghb.c1_x = Me.c1_x
      ghb.c1_y = Me.c1_y
      ghb.c2_x = Me.c2_x
      ghb.c2_y = Me.c2_y
      ghb.c3_x = Me.c3_x
      ghb.c3_y = Me.c3_y
      Return ghb
    End Function

#End Region

#Region " Geometry "

    Public Overrides Sub ClearCaches()
      ' UpdateEquation calls this before changing the control points, so a curve built from the
      ' old coordinates is released.
      If Not (m_crv Is Nothing) Then
        m_crv.Dispose() : m_crv = Nothing
      End If
    End Sub
    Public Overrides Function GDI_GraphPath(ByVal reg As System.Drawing.RectangleF) As System.Drawing.PointF()
      Return GH_AbstractGraph.CurveToPointFArray(Me.Curve, reg)
    End Function
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      ' Inputs at or beyond the ends skip the curve: with defaults, t = -0.5 gives c0_y = 0.0 and
      ' t = 1.2 gives c3_y = 1.0.
      If t <= 0.0 Then
        'Left is limiting control point.
        Return c0_y
      ElseIf t >= 1.0 Then
        'Right is limiting control point.
        Return c3_y
      Else
        Return GH_AbstractGraph.IntersectionEvaluate(Me.Curve, t)
      End If
    End Function

#End Region

#Region " Grips "

    Protected Overrides Sub CreateGrips()
      ClearGrips()
      ' The two end grips get the vertical constraint; the inner two are created without one.
      AddGrip(New GH_GraphGrip(c0_x, c0_y, GH_GripConstraint.vertical))
      AddGrip(New GH_GraphGrip(c1_x, c1_y))
      AddGrip(New GH_GraphGrip(c2_x, c2_y))
      AddGrip(New GH_GraphGrip(c3_x, c3_y, GH_GripConstraint.vertical))
    End Sub

    Protected Overrides Sub UpdateEquation()
      ClearCaches()
      c0_x = Me.Grips(0).X : c0_y = Me.Grips(0).Y
      c1_x = Me.Grips(1).X : c1_y = Me.Grips(1).Y
      c2_x = Me.Grips(2).X : c2_y = Me.Grips(2).Y
      c3_x = Me.Grips(3).X : c3_y = Me.Grips(3).Y
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property

#End Region

#Region " Rendering "

    Public Overrides Function Draw_PreRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer, ByVal index As Integer) As GH_GraphDrawInstruction
      ' Both handle lines, 0 to 1 and 2 to 3, are drawn only in the pass for grip 0, so each
      ' appears once per render.
      If index <> 0 Then Return GH_GraphDrawInstruction.none
      Dim pen As Drawing.Pen = GH_GraphContainer.Render_GuidePen()
      Dim ptA As Drawing.PointF = cnt.ToRegionBox(Me.Grips(0).Point)
      Dim ptB As Drawing.PointF = cnt.ToRegionBox(Me.Grips(1).Point)
      Dim ptC As Drawing.PointF = cnt.ToRegionBox(Me.Grips(2).Point)
      Dim ptD As Drawing.PointF = cnt.ToRegionBox(Me.Grips(3).Point)
      g.DrawLine(pen, ptA, ptB)
      g.DrawLine(pen, ptC, ptD)
      pen.Dispose()
      Return GH_GraphDrawInstruction.none
    End Function

#End Region

#Region " Identity "

    Public Overrides ReadOnly Property GraphTypeID() As System.Guid
      Get
        Return New Guid("{7026A6D2-9B94-4314-B6D3-6850EFF942FE}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Bezier_16x16
      End Get
    End Property

#End Region

#Region " IO "

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Each point is stored under the shared keys cpx and cpy with its grip index, which Read
      ' relies on to restore the order.
      writer.SetDouble("cpx", 0, c0_x) : writer.SetDouble("cpy", 0, c0_y)
      writer.SetDouble("cpx", 1, c1_x) : writer.SetDouble("cpy", 1, c1_y)
      writer.SetDouble("cpx", 2, c2_x) : writer.SetDouble("cpy", 2, c2_y)
      writer.SetDouble("cpx", 3, c3_x) : writer.SetDouble("cpy", 3, c3_y)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Grips are cleared before the fields change and recreated afterwards, so they match the
      ' loaded coordinates.
      ClearGrips()

      c0_x = reader.GetDouble("cpx", 0) : c0_y = reader.GetDouble("cpy", 0)
      c1_x = reader.GetDouble("cpx", 1) : c1_y = reader.GetDouble("cpy", 1)
      c2_x = reader.GetDouble("cpx", 2) : c2_y = reader.GetDouble("cpy", 2)
      c3_x = reader.GetDouble("cpx", 3) : c3_y = reader.GetDouble("cpy", 3)

      CreateGrips()
      Return True
    End Function

#End Region


  End Class
End Namespace
