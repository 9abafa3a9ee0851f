' A Boolean toggle parameter keeps one value in m_value and emits it as a single GH_Boolean on
' path {0} each time volatile data is collected. The attributes class lays out and draws a name
' capsule beside a True/False button, and it flips the value when that button is double-clicked.
' The nested proxy draws a check box for a remote panel, where a single click anywhere in its
' bounds flips the value. Both user paths flip Value and then call ExpireSolution(True); the
' canvas path records an undo event first. The value is saved under "ToggleValue" in files and as
' "True"/"False" strings by the state methods, and LoadState expires the solution with False.
Imports GH_IO.Serialization
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.RemotePanel

Namespace Grasshopper.Kernel.Special
Partial Public Class GH_BooleanToggleAttributes
  Inherits GH_Attributes(Of GH_BooleanToggle)

  Public Sub New(ByVal owner As GH_BooleanToggle)
    MyBase.New(owner)
    ' Layout runs here so the rectangles exist before the first render or hit test.
    Me.PerformLayout()
  End Sub

  Protected Overrides Sub Layout()
    Me.Pivot = GH_Convert.ToPoint(Pivot)
    ' H becomes the name box width: the nickname's text width plus 16 pixels of padding.
    Dim H As Integer = GH_FontServer.StringWidth(Me.Owner.NickName, GH_FontServer.StandardAdjusted)

    Dim boxWidth As Integer = 50

    H += 16

    ' A nickname 40 px wide gives a 56x22 name box, a 50x22 button to its right, and Bounds of
    ' 106x22.
    Me.m_name = New RectangleF(Pivot, New Size(H, 22))
    Me.m_button = New RectangleF(Me.m_name.Right, Me.m_name.Top, boxWidth, Me.m_name.Height)
    Me.Bounds = RectangleF.Union(Me.m_name, Me.m_button)

    ' Shrinking after Bounds is set keeps the drawn name and button 2 px inside the outline, so
    ' the button is 46x18.
    Me.m_name.Inflate(-2, -2)
    Me.m_button.Inflate(-2, -2)
  End Sub

  ''' <summary>
  ''' The toggle has no inputs; only the output grip added during rendering is shown.
  ''' </summary>
  Public Overrides ReadOnly Property HasInputGrip As Boolean
    Get
      Return False
    End Get
  End Property


  Public Overrides ReadOnly Property TooltipEnabled As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As Grasshopper.GUI.GH_TooltipDisplayEventArgs)
    If Me.m_button.Contains(point) Then
      e.Icon = Me.Owner.Icon_24x24
      e.Title = "Boolean Toggle"
      e.Text = "Double click here to toggle the Boolean state"
    Else
      MyBase.SetupTooltip(point, e)
    End If
  End Sub


  Public Overrides Function RespondToMouseDown(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
    ' Below half zoom the button is too small to target, so clicks fall through to the base
    ' handling, such as selecting or dragging.
    If e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5 Then
      ' Claiming the mouse-down on the button stops base handling from starting a drag before the
      ' double-click arrives.
      If Me.m_button.Contains(e.CanvasLocation) Then Return GH_ObjectResponse.Handled
    End If

    Return MyBase.RespondToMouseDown(sender, e)
  End Function

  Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Canvas.GH_Canvas, ByVal e As GUI.GH_CanvasMouseEvent) As Canvas.GH_ObjectResponse
    If e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5 Then
      If Me.m_button.Contains(e.CanvasLocation) Then
        ' The undo event is recorded before the flip, which captures the state to return to.
        Me.Owner.RecordUndoEvent("Toggle")
        Me.Owner.Value = Not Me.Owner.Value
        Me.Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Handled
      End If
    End If

    Return MyBase.RespondToMouseDoubleClick(sender, e)
  End Function

  Protected Overrides Sub Render(ByVal canvas As Grasshopper.GUI.Canvas.GH_Canvas, ByVal graphics As System.Drawing.Graphics, ByVal channel As Grasshopper.GUI.Canvas.GH_CanvasChannel)
    Select Case channel
      Case GH_CanvasChannel.Objects
        ' Drawing is skipped when the bounds, padded by 10, are off screen; only the Objects
        ' channel draws anything.
        Dim visible As Boolean = canvas.Viewport.IsVisible(Me.Bounds, 10)
        If visible = True Then
          Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)

          Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Normal)
          capsule.Font = GH_FontServer.StandardAdjusted
          capsule.AddOutputGrip(OutputGrip.Y)
          capsule.Render(graphics, Selected, Owner.Locked, True)
          capsule.Dispose()


          ' The fade value is used as the text alpha, so the nickname disappears entirely when it
          ' reaches zero.
          Dim channel_capsule As Integer = GH_Canvas.ZoomFadeLow
          If channel_capsule > 0 Then
            If Me.Owner.NickName.Length > 0 Then
              Dim _brush As New SolidBrush(Color.FromArgb(channel_capsule, style.Text))
              graphics.DrawString(Me.Owner.NickName, GH_FontServer.StandardAdjusted, _brush, Me.m_name, GH_TextRenderingConstants.CenterCenter)
              _brush.Dispose()
            End If
          End If

          Dim plt As GH_Palette = GH_Palette.Black


          ' The button gets its own black capsule, drawn unselected so its look does not change
          ' with selection.
          Dim paletteButton As GH_Capsule = GH_Capsule.CreateCapsule(Me.m_button, plt, 1, 0)
          paletteButton.TextOrientation = GH_Orientation.horizontal_center
          paletteButton.Font = GH_FontServer.ConsoleAdjusted
          paletteButton.Text = Grasshopper.Utility.TernaryIf(Of String)(Me.Owner.Value, "True", "False")
          paletteButton.Render(graphics, False, Owner.Locked, False)
          paletteButton.Dispose()
        End If
    End Select
  End Sub
End Class

Partial Public Class GH_BooleanToggle
  Inherits GH_Param(Of Kernel.Types.GH_Boolean)
  Implements IGH_StateAwareObject, IRcpAwareObject

  Public Overrides ReadOnly Property Kind As GH_ParamKind
    Get
      Return GH_ParamKind.floating
    End Get
  End Property
  Public Overrides ReadOnly Property DataType As GH_ParamData
    Get
      Return GH_ParamData.local
    End Get
  End Property
  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property

  Public Sub New()
    MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    ' A new toggle starts as False.
    m_value = False
  End Sub

  Public Overrides Sub CreateAttributes()
    m_attributes = New GH_BooleanToggleAttributes(Me)
  End Sub

#Region "Properties"
  Public Property Value() As Boolean
    Get
      Return m_value
    End Get
    Set(ByVal v As Boolean)
      m_value = v
    End Set
  End Property

  Protected Overrides Sub CollectVolatileData_Custom()
    ' Clearing first keeps exactly one item in the output, whatever was collected before.
    m_data.Clear()
    m_data.Append(New Kernel.Types.GH_Boolean(Me.m_value), New Kernel.Data.GH_Path(0))
  End Sub
#End Region

#Region "Component Metadata"
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle2_24x24
    End Get
  End Property
  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")
    End Get
  End Property
  Public Overrides ReadOnly Property IconCapableUI As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    ' Don't add any menu items to this thing.
  End Sub
#End Region

#Region "IO"
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    ' The toggle value is written next to the base parameter data, and Read takes it back under
    ' the same key.
    writer.SetBoolean("ToggleValue", Me.Value)
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    Me.Value = reader.GetBoolean("ToggleValue")
    Return MyBase.Read(reader)
  End Function
#End Region

  Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
    Return If(Me.m_value, "True", "False")
  End Function

  Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
    ' The check ignores case, and any other text, such as "yes" or an empty string, loads as
    ' False.
    If state.Equals("True", StringComparison.OrdinalIgnoreCase) Then
      Me.m_value = True
    Else
      Me.m_value = False
    End If
    ' Passes False, unlike the click handlers, which pass True after flipping the value.
    Me.ExpireSolution(False)
  End Sub

#Region "IRcpAwareObject"
  Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
    Return New GH_BooleanTogglePublishProxy(Me)
  End Function
  Public Class GH_BooleanTogglePublishProxy
    Inherits RcpDocumentObjectItem(Of GH_BooleanToggle)

    Public Sub New(owner As GH_BooleanToggle)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        ' A 16 px row makes the check box 16x16, since its side equals the row height.
        Return 16
      End Get
    End Property

    Private ReadOnly Property CheckBounds As Rectangle
      Get
        Dim b As Rectangle = ClientBounds
        b.Width = b.Height
        Return b
      End Get
    End Property
    Private ReadOnly Property NameBounds As Rectangle
      Get
        Dim b As Rectangle = ClientBounds
        ' The name starts one box width plus a 10 px gap to the right: in a 200x16 row it begins
        ' 26 px in and is 174 px wide.
        b.X += (b.Height + 10)
        b.Width -= (b.Height + 10)
        Return b
      End Get
    End Property

    Public Overrides Sub Render(G As Graphics)
      ' Smoothing is off so the 2 px outlines stay crisp, and it is set back to HighQuality at the
      ' end for later drawing on the same Graphics.
      G.SmoothingMode = SmoothingMode.None
      ' When the owning toggle is gone, the row shows a red-style box and a message instead of a
      ' value.
      If (Me.Owner Is Nothing) Then
        'draw error text
        Dim rect = Me.CheckBounds
        Dim errorPen = New Pen(ErrorColor, 2)
        Dim errorBrush = New SolidBrush(ErrorColor)
        G.DrawRectangle(errorPen, rect)
        G.DrawString("Toggle missing", GH_FontServer.StandardBold, errorBrush, Me.NameBounds, GH_TextRenderingConstants.NearCenter)
        errorPen.Dispose()
        errorBrush.Dispose()
      Else
        'draw edge
        Dim epen = New Pen(EdgeColor, 2)
        G.DrawRectangle(epen, Me.CheckBounds)
        epen.Dispose()

        If Me.Owner.Value = True Then
          'draw check
          Dim rect = Me.CheckBounds
          ' Insetting by 3 leaves a 10x10 filled square inside a 16x16 box.
          rect.Inflate(-3, -3)
          Dim cbrush = New SolidBrush(ActiveColor)
          G.FillRectangle(cbrush, rect)
          cbrush.Dispose()
        End If

        'draw name
        Dim nbrush = New SolidBrush(EdgeColor)
        G.DrawString(Me.Owner.NickName, GH_FontServer.StandardBold, nbrush, Me.NameBounds, GH_TextRenderingConstants.NearCenter)
        nbrush.Dispose()
      End If

      G.SmoothingMode = SmoothingMode.HighQuality
    End Sub

    Public Overrides Function MouseClick(e As MouseEventArgs) As GH_ObjectResponse
      If e.Button = MouseButtons.Left Then
        ' The whole row, inset by 1 px, is clickable, not only the check box, and no undo event is
        ' recorded here.
        Dim rect = Me.Bounds
        rect.Inflate(-1, -1)
        If rect.Contains(e.Location) Then
          If (Me.Owner IsNot Nothing) Then
            Me.Owner.Value = Not Me.Owner.Value
            Me.Owner.ExpireSolution(True)
            Return GH_ObjectResponse.Handled
          End If
        End If
      End If
      Return MyBase.MouseClick(e)
    End Function

    Public Overrides Function MouseDoubleClick(e As MouseEventArgs) As GH_ObjectResponse
      ' Double-clicks take the same path as single clicks, so each one flips the value the same
      ' way.
      Return MouseClick(e)
    End Function

  End Class
#End Region

End Class
End Namespace
