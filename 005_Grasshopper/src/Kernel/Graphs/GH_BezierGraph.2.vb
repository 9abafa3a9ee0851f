' Models a graph-mapper function as a cubic Bezier whose four control points are stored as
' separate x and y fields. Grips in the graph editor mirror those points. CreateGrips builds the
' grips from the fields, and UpdateEquation copies edited grip positions back and drops the cached
' NurbsCurve. ValueAt returns the end heights for t outside 0..1 and otherwise evaluates the curve
' at t. Write and Read store the eight coordinates under indexed "cpx" and "cpy" keys, and Read
' rebuilds the grips so the editor shows the loaded values.
Imports Grasshopper.GUI.Canvas
Imports System.Drawing.Drawing2D
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Graphs
  Partial Public Class GH_BezierGraph
    Inherits GH_AbstractGraph
    Public Sub New()
      MyBase.New("Bezier", "Bezier curve evaluator")
    End Sub

    ''' <summary>
    ''' The defaults put all four control points on the diagonal from (0,0) to (1,1), so a new
    ''' graph's curve is the straight line y = x.
    ''' </summary>
    Private c0_x As Double = 0.0, c1_x As Double = 0.25, c2_x As Double = 0.75, c3_x As Double = 1.0
    Private c0_y As Double = 0.0, c1_y As Double = 0.25, c2_y As Double = 0.75, c3_y As Double = 1.0

    ''' <summary>
    ''' Copies all eight coordinates into a new graph. m_crv is not carried over, so the duplicate
    ''' starts with no cached curve.
    ''' </summary>
    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim dup As New GH_BezierGraph

      dup.c0_x = c0_x : dup.c0_y = c0_y
      dup.c1_x = c1_x : dup.c1_y = c1_y
      dup.c2_x = c2_x : dup.c2_y = c2_y
      dup.c3_x = c3_x : dup.c3_y = c3_y

      Return dup
    End Function

    Private m_crv As NurbsCurve = Nothing
    ''' <summary>
    ''' Disposes the cached curve and clears the field. When nothing is cached, the call does
    ''' nothing.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If (Not m_crv Is Nothing) Then m_crv.Dispose() : m_crv = Nothing
    End Sub

    Public Overrides Function GDI_GraphPath(ByVal reg As System.Drawing.RectangleF) As System.Drawing.PointF()
      Return CurveToPointFArray(Me.Curve(), reg)
    End Function

    ''' <summary>
    ''' Inputs outside 0..1 return an end height without touching the curve. With the defaults, t =
    ''' -0.2 gives 0.0 and t = 1.5 gives 1.0.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      If (t <= 0) Then
        Return c0_y
      ElseIf (t >= 1) Then
        Return c3_y
      End If

      Return IntersectionEvaluate(Curve(), t)
    End Function

    ''' <summary>
    ''' Grip indices 0..3 map to c0..c3, and UpdateEquation reads them back by index, so this order
    ''' must be kept. Only the two end grips get GH_GripConstraint.vertical.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
      ClearGrips()

      AddGrip(New GH_GraphGrip(c0_x, c0_y, GH_GripConstraint.vertical))
      AddGrip(New GH_GraphGrip(c1_x, c1_y))
      AddGrip(New GH_GraphGrip(c2_x, c2_y))
      AddGrip(New GH_GraphGrip(c3_x, c3_y, GH_GripConstraint.vertical))
    End Sub
    ''' <summary>
    ''' Caches are cleared first so that no curve built from the old control points is kept after
    ''' the grips move.
    ''' </summary>
    Protected Overrides Sub UpdateEquation()
      ClearCaches()

      c0_x = Grips(0).X : c0_y = Grips(0).Y
      c1_x = Grips(1).X : c1_y = Grips(1).Y
      c2_x = Grips(2).X : c2_y = Grips(2).Y
      c3_x = Grips(3).X : c3_y = Grips(3).Y
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Both guide lines (c0 to c1 and c2 to c3) are drawn only on the call for grip 0, so they
    ''' appear once per render rather than once per grip.
    ''' </summary>
    Public Overrides Function Draw_PreRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer, ByVal index As Integer) As GH_GraphDrawInstruction
      If (index <> 0) Then Return GH_GraphDrawInstruction.none

      Dim c0, c1, c2, c3 As PointF
      Dim _guidePen As Pen = GH_GraphContainer.Render_GuidePen()
      c0 = cnt.ToRegionBox(Grips(0).Point)
      c1 = cnt.ToRegionBox(Grips(1).Point)
      c2 = cnt.ToRegionBox(Grips(2).Point)
      c3 = cnt.ToRegionBox(Grips(3).Point)

      g.DrawLine(_guidePen, c0, c1)
      g.DrawLine(_guidePen, c2, c3)
      _guidePen.Dispose()

      Return GH_GraphDrawInstruction.none
    End Function

    Public Overrides ReadOnly Property GraphTypeID As System.Guid
      Get
        Return New Guid("{7026A6D2-9B94-4314-B6D3-6850EFF942FE}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16 As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Bezier_16x16
      End Get
    End Property

    ''' <summary>
    ''' All x values share the key "cpx" and all y values share "cpy", told apart by index 0..3.
    ''' Read uses exactly the same keys and indices.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetDouble("cpx", 0, c0_x)
      writer.SetDouble("cpy", 0, c0_y)
      writer.SetDouble("cpx", 1, c1_x)
      writer.SetDouble("cpy", 1, c1_y)
      writer.SetDouble("cpx", 2, c2_x)
      writer.SetDouble("cpy", 2, c2_y)
      writer.SetDouble("cpx", 3, c3_x)
      writer.SetDouble("cpy", 3, c3_y)
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Existing grips are removed before the fields are overwritten. They are then rebuilt from
      ' the loaded values at the end.
      ClearGrips()

      c0_x = reader.GetDouble("cpx", 0)
      c0_y = reader.GetDouble("cpy", 0)
      c1_x = reader.GetDouble("cpx", 1)
      c1_y = reader.GetDouble("cpy", 1)
      c2_x = reader.GetDouble("cpx", 2)
      c2_y = reader.GetDouble("cpy", 2)
      c3_x = reader.GetDouble("cpx", 3)
      c3_y = reader.GetDouble("cpy", 3)

      CreateGrips()

      Return True
    End Function
  End Class
End Namespace
