' Draws a square-root curve anchored at an origin grip (Ox,Oy) and passing through a second grip
' (Gx,Gy). Opposite the second grip, the curve is point-mirrored through the origin.
' UpdateEquation copies the grips into the fields, and ValueAt derives the scale from them on
' every call. A dashed crosshair marks the origin before the curve is rendered.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.BehaviorEngine
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Graphs


  Public Class GH_SquareRootGraph
    Inherits GH_AbstractGraph
    ''' <summary>
    ''' The default second grip (0.5, √0.5) makes the curve exactly y = √t.
    ''' </summary>
    Private Ox As Double = 0.0
    Private Oy As Double = 0.0
    Private Gx As Double = 0.5
    Private Gy As Double = System.Math.Sqrt(0.5)

    Public Sub New()
      MyBase.New("Square Root", "Square root distribution")
    End Sub

    Protected Overloads Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim sd As New GH_SquareRootGraph()
      sd.Ox = Ox
      sd.Oy = Oy
      sd.Gx = Gx
      sd.Gy = Gy
      Return sd
    End Function

    ''' <summary>
    ''' The scale Dy/√|Dx| makes t=Gx return Oy+Dy = Gy. Example with the defaults: Dx=0.5 and
    ''' Dy=√0.5 give a scale of 1, so the value is √t. The flat case Dy=0 is tested before Dx=0, so
    ''' coincident grips give a constant Oy rather than NaN.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      Dim Dx As Double = Gx - Ox
      Dim Dy As Double = Gy - Oy

      If Dy = 0.0 Then
        Return Oy
      End If

      If Dx = 0.0 Then
        Return Double.NaN
      End If

      t = t - Ox

      Dim val As Double = Dy / System.Math.Sqrt(System.Math.Abs(Dx)) * System.Math.Sqrt(System.Math.Abs(t))

      ' Inputs on the same side of the origin as the second grip rise towards it, and inputs on
      ' the other side are mirrored through the origin. At t=Ox the signs differ (0 against ±1),
      ' but val is 0, so Oy is returned.
      If Math.Sign(t) = Math.Sign(Dx) Then
        val = Oy + val
      Else
        val = Oy - val
      End If

      Return val
    End Function
    Protected Overrides Sub CreateGrips()
      ClearGrips()
      AddGrip(New GH_GraphGrip(Ox, Oy))
      AddGrip(New GH_GraphGrip(Gx, Gy))
    End Sub
    Protected Overrides Sub UpdateEquation()
      Ox = Grips(0).X
      Oy = Grips(0).Y
      Gx = Grips(1).X
      Gy = Grips(1).Y
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Not (Gx = Ox)
      End Get
    End Property

    ''' <summary>
    ''' The dashed crosshair through the origin grip is always drawn, and the curve rendering always
    ''' continues after it.
    ''' </summary>
    Public Overloads Overrides Function Draw_PreRenderGraph(ByVal g As Graphics, ByVal cnt As GH_GraphContainer) As GH_GraphDrawInstruction
      Dim Xp As Int32 = Convert.ToInt32(cnt.ToRegionBox_x(Ox))
      Dim Yp As Int32 = Convert.ToInt32(cnt.ToRegionBox_y(Oy))
      Dim dash As New Pen(Color.FromArgb(80, Color.Black))
      dash.DashPattern = New Single() {2.0F, 2.0F}
      g.DrawLine(dash, Xp, cnt.Region.Top, Xp, cnt.Region.Bottom)
      g.DrawLine(dash, cnt.Region.Left, Yp, cnt.Region.Right, Yp)
      dash.Dispose()
      Return GH_GraphDrawInstruction.none
    End Function

    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{E0FD87E8-918F-4f9b-8388-FBED08D07367}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_SquareRoot_16x16
      End Get
    End Property
    Public Overloads Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("Ox", Ox)
      writer.SetDouble("Oy", Oy)
      writer.SetDouble("Gx", Gx)
      writer.SetDouble("Gy", Gy)
      Return True
    End Function
    Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearGrips()
      Ox = reader.GetDouble("Ox")
      Oy = reader.GetDouble("Oy")
      Gx = reader.GetDouble("Gx")
      Gy = reader.GetDouble("Gy")
      CreateGrips()
      Return True
    End Function

  End Class

End Namespace
