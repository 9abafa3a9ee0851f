' Canvas attributes for a cluster input hook, with only an output grip, drawn one unit left of the
' base position, and a hook shape and a name shape around the nickname. Both the tooltip and the
' palette depend on how many recipients the owner has; with none, the hook is drawn in the warning
' palette. Render keeps the layout in step with the nickname by comparing it against a cached copy
' before drawing.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Provides a base class for input cluster hook attributes.
  ''' </summary>
  Public Class GH_ClusterInputHookAttributes
    Inherits GH_ClusterHookAttributes(Of GH_ClusterInputHook)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ClusterInputHookAttributes"/> class.
    ''' </summary>
    ''' <param name="owner">Owner of the hook.</param>
    Public Sub New(owner As GH_ClusterInputHook)
      MyBase.New(owner)
      ' Starting from an empty string means the first render with a non-empty nickname triggers a
      ' layout.
      Me.m_currentNickName = String.Empty
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property OutputGrip As PointF
      Get
        Dim pointF1 As PointF = MyBase.OutputGrip
        pointF1.X -= 1.0F
        Return pointF1
      End Get
    End Property

    ''' <summary>
    ''' Override tooltip setup.
    ''' </summary>
    Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
      e.Icon = Owner.Icon_24x24
      e.Title = Owner.Name
      e.Text = Owner.Description
      Dim num = Owner.Recipients.Count
      ' Counts of 0 and 1 get fixed sentences; with 3 recipients, for example, the last branch
      ' runs and 3 is inserted into the description.
      If num = 0 Then
        e.Description = "封包输入端电池应至少连接一个接收者。"
      ElseIf num = 1 Then
        e.Description = "封包输入端电池将数据提供给单个接收者。"
      ElseIf num > 1 Then
        e.Description = String.Format("封包输入端电池将数据提供给{0}个接收者。", Owner.Recipients.Count)
      End If
    End Sub

    ''' <summary>
    ''' Custom rendering for GH_ClusterInputHookAttributes.
    ''' </summary>
    Protected Overrides Sub Render(canvas As Grasshopper.GUI.Canvas.GH_Canvas, graphics As Graphics, channel As Grasshopper.GUI.Canvas.GH_CanvasChannel)

      'Manage nickname changes.
      If Owner.NickName <> m_currentNickName Then
        ' The nickname changed since the last layout. Because this check runs before the channel
        ' switch on every render call, Bounds and NameBounds are recomputed for the new name
        ' before anything is drawn.
        m_currentNickName = Owner.NickName
        ExpireLayout()
        Layout()
      End If

      Select Case channel
        Case Grasshopper.GUI.Canvas.GH_CanvasChannel.Objects
          If canvas.Viewport.IsVisible(Bounds, 10.0F) Then
            Dim warning As GH_PaletteStyle = GUI.Canvas.GH_Skin.palette_normal_standard
            ' No recipients selects the warning palette; otherwise the black palette is used, each
            ' in its selected or standard variant.
            If Owner.Recipients.Count = 0 Then
              If Selected Then
                warning = GUI.Canvas.GH_Skin.palette_warning_selected
              Else
                warning = GUI.Canvas.GH_Skin.palette_warning_standard
              End If
            ElseIf Selected Then
              warning = GUI.Canvas.GH_Skin.palette_black_selected
            Else
              warning = GUI.Canvas.GH_Skin.palette_black_standard
            End If
            GUI.Canvas.GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, Me.OutputGrip, True)
            Me.RenderHookShape(graphics, canvas.Viewport.Zoom, Me.Bounds, warning)
            Me.RenderNameShape(graphics, canvas.Viewport.Zoom, Me.NameBounds, warning)
            Dim alpha As Integer = GUI.Canvas.GH_Canvas.ZoomFadeLow
            ' The nickname is drawn in black with alpha from ZoomFadeLow, and is skipped entirely
            ' when that alpha is zero.
            If alpha > 0 Then
              canvas.SetSmartTextRenderingHint()
              Dim brush As New SolidBrush(Color.FromArgb(alpha, Color.Black))
              graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, brush, NameBounds, GUI.GH_TextRenderingConstants.CenterCenter)
              brush.Dispose()
            End If
          End If
      End Select
    End Sub

    ''' <summary>
    ''' The last nickname a layout was computed for.
    ''' </summary>
    Private m_currentNickName As String
  End Class

End Namespace
