' A floating input parameter that outputs one boolean, together with the canvas attributes and the
' remote-panel proxy that display and flip it. The current state lives only in m_value, which
' CollectVolatileData_Custom wraps in a single GH_Boolean on path {0} whenever a solution collects
' data. A canvas double-click or a proxy click inverts Value and then calls ExpireSolution(True),
' because the Value setter does not expire anything itself. The state is persisted under
' "ToggleValue" in Write and Read, and as the strings "True" or "False" through SaveState and
' LoadState.
Imports System
Imports System.Linq
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.RemotePanel
Imports Grasshopper.Kernel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special

  Public Class GH_BooleanToggleAttributes
    Inherits GH_Attributes(Of GH_BooleanToggle)

    ''' <summary>
    ''' Layout runs at construction so the name and button rectangles exist before the first render
    ''' or hit test.
    ''' </summary>
    Public Sub New(owner As GH_BooleanToggle)
      MyBase.New(owner)
      PerformLayout()
    End Sub

    ''' <summary>
    ''' Lays out a name box sized to the nickname, followed by a fixed 50-wide button, both 22 high.
    ''' For example, a nickname 40 wide gives a 56×22 name box at the pivot and a 50×22 button
    ''' starting 56 to the right, so Bounds is 106×22. After the 2-unit inset the drawn boxes become
    ''' 52×18 and 46×18.
    ''' </summary>
    Protected Overrides Sub Layout()

      ' Converting the pivot to an integer Point puts the whole layout on whole coordinates.
      Pivot = GH_Convert.ToPoint(Pivot)

      Dim tWidth As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted)
      Dim bWidth As Integer = 50

      ' Adds 16 units of padding around the nickname text.
      tWidth += 16

      m_name = New RectangleF(Pivot, New Size(tWidth, 22))
      m_button = New RectangleF(m_name.Right, m_name.Top, bWidth, m_name.Height)
      ' Bounds is taken from the full-size rectangles before they are shrunk, so the capsule
      ' outline encloses both boxes with a 2-unit margin.
      Bounds = RectangleF.Union(m_name, m_button)

      m_name.Inflate(-2.0F, -2.0F)
      m_button.Inflate(-2.0F, -2.0F)

    End Sub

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

    Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)

      ' Only the button area gets the toggle-specific tooltip; anywhere else falls back to the
      ' base tooltip.
      If (m_button.Contains(point)) Then
        e.Icon = Owner.Icon_24x24
        e.Title = "布尔开关"
        e.Text = "双击此以切换布尔状态"
      Else
        MyBase.SetupTooltip(point, e)
      End If

    End Sub

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

      ' Left presses on the button at zoom 0.5 or more are claimed here without changing anything,
      ' so they do not reach the base handler. The actual toggle happens on double-click.
      If (e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        Return GH_ObjectResponse.Handled
      End If

      Return MyBase.RespondToMouseDown(sender, e)

    End Function

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If (e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        ' The undo record is taken before the value changes, so undoing restores the previous
        ' state.
        Owner.RecordUndoEvent("开关")
        Owner.Value = Not Owner.Value
        ' The setter does not expire anything, so the solution has to be expired here for
        ' downstream objects to see the new value.
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Handled
      End If

      Return MyBase.RespondToMouseDoubleClick(sender, e)

    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As System.Drawing.Graphics, channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects

          ' Skips all drawing when Bounds, grown by a 10-unit margin, is outside the viewport.
          If (canvas.Viewport.IsVisible(Bounds, 10.0F)) Then

            'Get the render colours for this object
            Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)

            'Render the main capsule
            Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
            capsule.Font = GH_FontServer.StandardAdjusted
            capsule.AddOutputGrip(OutputGrip.Y)
            capsule.Render(graphics, Selected, Owner.Locked, True)
            capsule.Dispose()

            'Render Name
            Dim fade As Integer = GH_Canvas.ZoomFadeLow
            ' ZoomFadeLow is used as the text alpha, and the nickname is not drawn at all when it
            ' is zero.
            If (fade > 0) Then
              If Owner.NickName.Length > 0 Then
                Dim width As New SolidBrush(Color.FromArgb(fade, style.Text))
                graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, width, m_name, GH_TextRenderingConstants.CenterCenter)
                width.Dispose()
              End If
            End If

            'Draw the button
            Dim palette As GH_Palette = GH_Palette.Black
            Dim button As GH_Capsule = GH_Capsule.CreateCapsule(m_button, palette, 1, 0)
            button.TextOrientation = GH_Orientation.horizontal_center
            button.Font = GH_FontServer.ConsoleAdjusted
            ' The button shows the current value as text and is always rendered unselected,
            ' whatever the object's selection state.
            button.Text = CStr(IIf(Owner.Value, "True", "False"))
            button.Render(graphics, False, Owner.Locked, False)
            button.Dispose()

          End If
      End Select
    End Sub

    ''' <summary>
    ''' Inset rectangle the nickname is drawn into, set by Layout.
    ''' </summary>
    Private m_name As RectangleF

    ''' <summary>
    ''' Inset rectangle that is both the drawn button and the hit area for clicks and tooltips.
    ''' </summary>
    Private m_button As RectangleF
  End Class

  Public Class GH_BooleanToggle
    Inherits GH_Param(Of GH_Boolean)
    Implements IGH_StateAwareObject
    Implements IRcpAwareObject

    ''' <summary>
    ''' Replaces all volatile data with exactly one item, so the output holds one boolean on path
    ''' {0} regardless of earlier contents.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()

      m_data.Clear()
      m_data.Append(New GH_Boolean(m_value), New GH_Path(0))

    End Sub

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("布尔开关", "Toggle", "布尔(真/假)开关", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_BooleanToggleAttributes(Me)
    End Sub

    ''' <summary>
    ''' Changing Value only stores it; callers that want a recomputation must expire the solution
    ''' themselves.
    ''' </summary>
    Public Property Value As Boolean
      Get
        Return m_value
      End Get
      Set(value As Boolean)
        m_value = value
      End Set
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle2_24x24
      End Get
    End Property

    Public Overloads Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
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

    ''' <summary>
    ''' Overridden with an empty body so the toggle adds no menu items of its own.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' The toggle state is written before the base parameter data, and Read reads the same key back
    ''' before the base read.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetBoolean("ToggleValue", Value)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Value = reader.GetBoolean("ToggleValue")
      Return MyBase.Read(reader)
    End Function

    Private m_value As Boolean = False

#Region "Save and Restore State"

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      Return CStr(IIf(m_value, "True", "False"))
    End Function

    ''' <summary>
    ''' Matching ignores case, so "true" or "TRUE" give True and any other text gives False.
    ''' ExpireSolution(False) marks the object expired without starting a new solution from this
    ''' call.
    ''' </summary>
    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      If state.Equals("True", StringComparison.OrdinalIgnoreCase) Then
        m_value = True
      Else
        m_value = False
      End If
      ExpireSolution(False)
    End Sub

#End Region


    ''' <summary>
    ''' Remote-panel item that draws the toggle as a check box followed by the nickname, and flips
    ''' the owner on click.
    ''' </summary>
    Public Class GH_BooleanTogglePublishProxy
      Inherits RcpDocumentObjectItem(Of Grasshopper.Kernel.Special.GH_BooleanToggle)

      Public Sub New(owner As GH_BooleanToggle)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          Return 16
        End Get
      End Property

      Private ReadOnly Property CheckBounds As Rectangle
        Get
          ' Makes a square check box at the left edge by setting its width equal to the client
          ' height.
          Dim clientRect As Rectangle = ClientBounds
          clientRect.Width = clientRect.Height
          Return clientRect
        End Get
      End Property

      Private ReadOnly Property NameBounds As Rectangle
        Get
          ' The label area starts after the check box plus a 10-unit gap. For example, a 200×16
          ' client area gives a label 174 wide starting 26 units in.
          Dim rectangle1 As Rectangle = ClientBounds
          rectangle1.X += rectangle1.Height + 10
          rectangle1.Width -= rectangle1.Height + 10
          Return rectangle1
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)
        ' Smoothing is turned off while the 2-unit lines are drawn, then restored to HighQuality
        ' at the end.
        G.SmoothingMode = SmoothingMode.None
        ' With no owner, the item draws an error frame and message instead of a state.
        If Owner Is Nothing Then
          Dim _CheckBounds As Rectangle = CheckBounds
          Dim errpen As New Pen(ErrorHint, 2.0F)
          Dim errbrush As New SolidBrush(ErrorHint)
          G.DrawRectangle(errpen, _CheckBounds)
          G.DrawString("开关失踪", GH_FontServer.StandardBold, errbrush, CType(NameBounds, RectangleF), GH_TextRenderingConstants.NearCenter)
          errpen.Dispose()
          errbrush.Dispose()
        Else
          Dim rectanglePen As New Pen(NormalEdge, 2.0F)
          G.DrawRectangle(rectanglePen, CheckBounds)
          rectanglePen.Dispose()
          Dim brush As SolidBrush
          If Owner.Value Then
            Dim fillBounds As Rectangle = CheckBounds
            ' A True state fills the box inset by 3 units; a False state leaves only the outline.
            fillBounds.Inflate(-3, -3)
            Dim fillBrush As New SolidBrush(ActiveFill)
            G.FillRectangle(fillBrush, fillBounds)
            fillBrush.Dispose()
          End If

          brush = New SolidBrush(NormalEdge)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, brush, CType(NameBounds, RectangleF), GH_TextRenderingConstants.NearCenter)
          brush.Dispose()
        End If
        G.SmoothingMode = SmoothingMode.HighQuality
      End Sub

      Public Overrides Function MouseClick(e As MouseEventArgs) As GH_ObjectResponse
        If e.Button = MouseButtons.Left Then
          ' Hit testing uses the whole item bounds shrunk by 1 unit, not just the check box, so
          ' clicking the label also toggles.
          Dim textBounds As Rectangle = Bounds
          textBounds.Inflate(-1, -1)
          If textBounds.Contains(e.Location) AndAlso Owner IsNot Nothing Then
            Owner.Value = Not Owner.Value

            Owner.ExpireSolution(True)
            Return GH_ObjectResponse.Handled
          End If
        End If

        Return MyBase.MouseClick(e)
      End Function

      ''' <summary>
      ''' A double click is routed through the same toggle logic as a single click.
      ''' </summary>
      Public Overrides Function MouseDoubleClick(e As MouseEventArgs) As GH_ObjectResponse
        Return Me.MouseClick(e)
      End Function
    End Class

    Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_BooleanTogglePublishProxy(Me)
    End Function
  End Class

End Namespace
