' Models a graph as one cubic curve through four control points, kept as eight coordinate fields.
' CreateGrips builds editable grips from those fields and UpdateEquation copies the grip positions
' back. The native curve is cached, and both ValueAt and GDI_GraphPath read it through Curve.
' ClearCaches must therefore run whenever the coordinates change, as UpdateEquation and Read do,
' so that the next call rebuilds the curve.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Graphs

Public Class EH_BezierGraph
  Inherits EH_AbstractGraph

#Region " Constructors "

  Public Sub New()
    MyBase.New("Bezier", "Bezier curve evaluator")
  End Sub
  ''' <summary>
  ''' Copies only the eight coordinates, so the copy's curve cache starts empty and is built on its
  ''' first use.
  ''' </summary>
  Protected Overrides Function CreateDerivedDuplicate() As EH_AbstractGraph
    Dim item As New EH_BezierGraph
    item.c0_x = c0_x
    item.c0_y = c0_y
    item.c1_x = c1_x
    item.c1_y = c1_y
    item.c2_x = c2_x
    item.c2_y = c2_y
    item.c3_x = c3_x
    item.c3_y = c3_y
    Return item
  End Function

#End Region

#Region " State "

  ''' <summary>
  ''' Disposes the native curve before dropping the reference; Curve rebuilds it from the current
  ''' fields on its next call.
  ''' </summary>
  Public Overrides Sub ClearCaches()
    If m_crv IsNot Nothing Then
      m_crv.Dispose()
      m_crv = Nothing
    End If
  End Sub

#End Region

#Region " Parameters "

  ''' <summary>
  ''' The default points all lie on the diagonal from (0,0) to (1,1), so a new graph starts as a
  ''' straight line.
  ''' </summary>
  Private c0_x As Double = 0
  Private c0_y As Double = 0
  Private c1_x As Double = 0.25
  Private c1_y As Double = 0.25
  Private c2_x As Double = 0.75
  Private c2_y As Double = 0.75
  Private c3_x As Double = 1
  Private c3_y As Double = 1

#End Region

#Region " Derived Members "

#Region " Geometry "

  Private m_crv As RMA.OpenNURBS.OnNurbsCurve
  Protected Function Curve() As RMA.OpenNURBS.OnNurbsCurve
    If m_crv Is Nothing Then
      'Create curve.
      Dim pts(3) As RMA.OpenNURBS.On3dPoint

      pts(0) = New RMA.OpenNURBS.On3dPoint(c0_x, c0_y, 0)
      pts(1) = New RMA.OpenNURBS.On3dPoint(c1_x, c1_y, 0)
      pts(2) = New RMA.OpenNURBS.On3dPoint(c2_x, c2_y, 0)
      pts(3) = New RMA.OpenNURBS.On3dPoint(c3_x, c3_y, 0)
      m_crv = New RMA.OpenNURBS.OnNurbsCurve
      ' Order 4 with four control points gives a clamped curve with a single cubic span that runs
      ' from point 0 to point 3.
      m_crv.CreateClampedUniformNurbs(3, 4, pts)
    End If
    Return m_crv
  End Function
  Public Overrides Function GDI_GraphPath(ByVal reg As System.Drawing.RectangleF) As System.Drawing.PointF()
    Return OnCurveToPointFArray(Curve, reg)
  End Function
  Public Overrides Function ValueAt(ByVal t As Double) As Double
    ' Inputs outside 0..1 skip the curve and return the y of the nearest end point, so t = 1.5
    ' gives c3_y.
    If t <= 0 Then Return c0_y
    If t >= 1 Then Return c3_y
    Return IntersectionEvaluate(Curve, t)
  End Function

#End Region

#Region " Grips "

  Protected Overrides Sub CreateGrips()
    ClearGrips()
    ' Grip indices must match UpdateEquation and Draw_PreRenderGrip. Only the two end grips get
    ' the vertical constraint.
    AddGrip(New EH_GraphGrip(c0_x, c0_y, EH_GripConstraint.vertical))
    AddGrip(New EH_GraphGrip(c1_x, c1_y))
    AddGrip(New EH_GraphGrip(c2_x, c2_y))
    AddGrip(New EH_GraphGrip(c3_x, c3_y, EH_GripConstraint.vertical))
  End Sub
  Protected Overrides Sub UpdateEquation()
    ' The cache is dropped first so that the next Curve call uses the new grip positions.
    ClearCaches()
    c0_x = Grips(0).X
    c0_y = Grips(0).Y
    c1_x = Grips(1).X
    c1_y = Grips(1).Y
    c2_x = Grips(2).X
    c2_y = Grips(2).Y
    c3_x = Grips(3).X
    c3_y = Grips(3).Y
  End Sub
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Function Draw_PreRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As EH_GraphContainer, ByVal index As Integer) As EH_GraphDrawInstruction
    ' Both guide lines, from grip 0 to grip 1 and from grip 2 to grip 3, are drawn only on grip
    ' 0's pass, so each line is drawn once per render.
    If index <> 0 Then Return EH_GraphDrawInstruction.none
    Dim pen As System.Drawing.Pen = EH_GraphContainer.Render_GuidePen()
    g.DrawLine(pen, cnt.ToRegionBox(Grips(0).Point), cnt.ToRegionBox(Grips(1).Point))
    g.DrawLine(pen, cnt.ToRegionBox(Grips(2).Point), cnt.ToRegionBox(Grips(3).Point))
    pen.Dispose()
    Return EH_GraphDrawInstruction.none
  End Function

#End Region

#Region " Type "

  Public Overrides ReadOnly Property GraphTypeID() As System.Guid
    Get
      Return New Guid("{7026A6D2-9B94-4314-B6D3-6850EFF942FE}")
    End Get
  End Property

#End Region

#Region " Appearance "

  Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
    Get
      Return My.Resources.Graph_Bezier_16x16
    End Get
  End Property

#End Region

#End Region

#Region " I/O "

  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    ' Each x is stored under "cpx" and each y under "cpy", indexed 0 to 3, and Read uses the same
    ' keys.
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

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' Grips and the cache are cleared before loading, and the grips are rebuilt afterwards so they
    ' match the loaded coordinates.
    ClearGrips()
    ClearCaches()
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

#End Region

End Class

End Namespace
