' Models a parabola whose vertex is the first grip (Ox,Oy) and which passes through the second
' grip (Px,Py). UpdateEquation copies the grip positions straight into the four fields, and
' ValueAt evaluates the curve from those fields on each call. Equal x coordinates for the two
' grips leave the width undefined, so the graph then reports itself invalid, returns NaN and draws
' only a vertical guide.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.BehaviorEngine
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Graphs


  Public Class GH_ParabolaGraph
    Inherits GH_AbstractGraph

    Private Ox As Double = 0.5
    Private Oy As Double = 0.0
    Private Px As Double = 0.75
    Private Py As Double = 0.25

    Public Sub New()
      MyBase.New("Parabola", "Parabolic distribution")
    End Sub

    Protected Overloads Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph

      Dim dup As New GH_ParabolaGraph()

      dup.Ox = Ox
      dup.Oy = Oy
      dup.Px = Px
      dup.Py = Py

      Return dup
    End Function

    ''' <summary>
    ''' Equal x coordinates would divide by zero below, so NaN is returned first.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double

      If Ox = Px Then
        Return Double.NaN
      End If

      ' Because u - Ox equals (t-Ox)/(Px-Ox), the result is ((t-Ox)/(Px-Ox))^2 * (Py-Oy) + Oy.
      ' Example with the defaults: t=0.75 gives 1*0.25 + 0 = 0.25, which is the second grip, and
      ' t=0.25 gives the same 0.25 by symmetry about x 0.5.
      Dim u As Double = (t - Ox) / (Px - Ox) + Ox

      Return ((u - Ox) ^ 2) * (Py - Oy) + Oy

    End Function

    Protected Overrides Sub CreateGrips()
      ClearGrips()
      AddGrip(New GH_GraphGrip(Ox, Oy))
      AddGrip(New GH_GraphGrip(Px, Py))
    End Sub
    Protected Overrides Sub UpdateEquation()
      Ox = Grips(0).X
      Oy = Grips(0).Y
      Px = Grips(1).X
      Py = Grips(1).Y
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Not (Ox = Px)
      End Get
    End Property

    ''' <summary>
    ''' A vertical line is always drawn at the vertex x. It is a solid guide followed by skip when
    ''' the parabola is degenerate. Otherwise it is a faint dashed axis of symmetry, and the normal
    ''' curve rendering continues.
    ''' </summary>
    Public Overloads Overrides Function Draw_PreRenderGraph(ByVal g As Graphics, ByVal cnt As GH_GraphContainer) As GH_GraphDrawInstruction

      Dim Xp As Int32 = Convert.ToInt32(cnt.ToRegionBox_x(Ox))

      If Ox = Px Then

        Dim pen As Pen = GH_GraphContainer.Render_GuidePen
        g.DrawLine(pen, Xp, cnt.Region.Top, Xp, cnt.Region.Bottom)
        pen.Dispose()

        Return GH_GraphDrawInstruction.skip

      End If

      Dim dash As New Pen(Color.FromArgb(80, Color.Black))

      dash.DashPattern = New Single() {2.0F, 2.0F}
      g.DrawLine(dash, Xp, cnt.Region.Top, Xp, cnt.Region.Bottom)
      dash.Dispose()

      Return GH_GraphDrawInstruction.none
    End Function

    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{30D3A94F-E362-43f1-9CE1-2E2DABBF7265}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Parabola_16x16
      End Get
    End Property
    Public Overloads Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("Ox", Ox)
      writer.SetDouble("Oy", Oy)
      writer.SetDouble("Px", Px)
      writer.SetDouble("Py", Py)
      Return True
    End Function
    ''' <summary>
    ''' The grips are cleared before the fields change and are rebuilt afterwards, so grip positions
    ''' always reflect the loaded values.
    ''' </summary>
    Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearGrips()
      Ox = reader.GetDouble("Ox")
      Oy = reader.GetDouble("Oy")
      Px = reader.GetDouble("Px")
      Py = reader.GetDouble("Py")
      CreateGrips()
      Return True
    End Function


  End Class

End Namespace
