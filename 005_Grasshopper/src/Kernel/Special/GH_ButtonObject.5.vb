' A momentary button parameter that outputs one of two user-defined expression values, depending
' on whether it is held down, plus its canvas attributes and remote-panel proxy. Pressing sets
' ButtonDown and expires the solution, and releasing clears it and expires again, so a solution
' runs for each transition. EvaluateExpressions parses each expression string into a cached value
' and records any failures, which CollectVolatileData_Custom later reports as errors. Setting an
' expression clears its cached value, so EvaluateExpressions must run before the next solution;
' the menu handlers and Read both do this.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.RemotePanel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special

  Public Class GH_ButtonObjectAttributes
    Inherits GH_Attributes(Of GH_ButtonObject)

    Public Sub New(owner As GH_ButtonObject)
      MyBase.New(owner)
      ' Layout runs before first use so the hit rectangles exist, and m_captured starts False
      ' because no press is in progress.
      PerformLayout()
      m_captured = False
    End Sub

    ''' <summary>
    ''' A nickname 30 wide yields a 46×22 name box at the pivot and a 50×22 button beside it, so
    ''' Bounds is 96×22. After the 2-unit inset the drawn boxes are 42×18 and 46×18.
    ''' </summary>
    Protected Overrides Sub Layout()
      Pivot = GH_Convert.ToPoint(Pivot)

      Dim tWidth As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted)
      Dim bWidth As Integer = 50

      tWidth += 16

      m_name = New RectangleF(Pivot, New Size(tWidth, 22))
      m_button = New RectangleF(m_name.Right, m_name.Top, bWidth, m_name.Height)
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
      If m_button.Contains(point) Then
        e.Icon = Owner.Icon_24x24
        e.Title = "按钮"
        e.Text = "点此以切换按钮状态"
        ' The description lists both expression strings so the user can see what each state
        ' outputs.
        e.Description = [String].Format("正常:  {0}", Owner.ExpressionNormal) & Environment.NewLine & [String].Format("按压: {0}", Owner.ExpressionPressed)
      Else
        MyBase.SetupTooltip(point, e)
      End If
    End Sub

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' A left press on the button at zoom 0.5 or more presses it at once and returns Capture, so
      ' later mouse events come to these attributes until Release is returned.
      If e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation) Then
        m_captured = True
        Owner.ButtonDown = True
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Capture
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Either flag means a press is active. Both flags are cleared together so the state cannot
      ' stay half-pressed, and the solution is expired again so the normal value is output.
      If Owner.ButtonDown Or m_captured Then
        m_captured = False
        Owner.ButtonDown = False
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' If a move arrives while captured but the left button is no longer held, the button is
      ' released here the same way as on mouse-up.
      If m_captured And e.Button <> MouseButtons.Left Then
        m_captured = False
        Owner.ButtonDown = False
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Release
      End If

      Return MyBase.RespondToMouseMove(sender, e)
    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As System.Drawing.Graphics, channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects
          ' Drawing happens only in the Objects channel, and only when Bounds plus a 10-unit
          ' margin is visible.
          If canvas.Viewport.IsVisible(Bounds, 10.0F) Then
            Dim fade As Integer = GH_Canvas.ZoomFadeLow

            'Get the render colours for this object
            Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)

            'Render the main capsule
            Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
            capsule.Font = GH_FontServer.StandardAdjusted
            capsule.AddOutputGrip(OutputGrip.Y)
            capsule.Render(graphics, Selected, Owner.Locked, True)
            capsule.Dispose()

            'Render Name
            If Owner.NickName.Length > 0 Then
              ' The text rendering hint is set before the nickname is drawn, using ZoomFadeLow as
              ' its alpha.
              canvas.SetSmartTextRenderingHint()
              Dim width As New SolidBrush(Color.FromArgb(fade, style.Text))
              graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, width, m_name, GH_TextRenderingConstants.CenterCenter)
              width.Dispose()
            End If

            'Draw the button
            Dim button As GH_Capsule = GH_Capsule.CreateCapsule(m_button, GH_Palette.Black, 1, 9)
            ' Only the grips come from the render engine here; the button body is drawn below so
            ' that the pressed look can differ from the released one.
            button.RenderEngine.RenderGrips(graphics)

            style = GH_Skin.palette_black_standard
            ' When pressed, the outline shape is filled with a vertical gradient from the black
            ' palette fill to that fill offset by 100. When released, the standard background and
            ' highlight are drawn. The outline is drawn in both cases.
            If Owner.ButtonDown Then
              Dim gradient As New LinearGradientBrush(button.Box, GH_GraphicsUtil.OffsetColour(style.Fill, 0), GH_GraphicsUtil.OffsetColour(style.Fill, 100), LinearGradientMode.Vertical)
              graphics.FillPath(gradient, button.OutlineShape)
              gradient.Dispose()
            Else
              button.RenderEngine.RenderBackground(graphics, canvas.Viewport.Zoom, style)
              button.RenderEngine.RenderHighlight(graphics)
            End If

            button.RenderEngine.RenderOutlines(graphics, canvas.Viewport.Zoom, style)
            button.Dispose()
          End If
      End Select
    End Sub

    ''' <summary>
    ''' True from a press captured by these attributes until its release.
    ''' </summary>
    Private m_captured As Boolean

    Private m_name As RectangleF

    Private m_button As RectangleF
  End Class


  Public Class GH_ButtonObject
    Inherits GH_Param(Of IGH_Goo)
    Implements IRcpAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("按钮", "Button", "具有两个值的按钮对象", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ButtonObjectAttributes(Me)
    End Sub

    ''' <summary>
    ''' Only stores the flag; whoever changes it must expire the solution so the output switches.
    ''' </summary>
    Public Property ButtonDown As Boolean
      Get
        Return m_buttonDown
      End Get
      Set(value As Boolean)
        m_buttonDown = value
      End Set
    End Property

    Public Property ExpressionNormal As String
      Get
        Return m_expNormal
      End Get
      Set(value As String)
        ' The cached value is discarded because it no longer matches the new text, and it stays
        ' Nothing until EvaluateExpressions runs.
        m_expNormal = value
        m_valNormal = Nothing
      End Set
    End Property

    Public Property ExpressionPressed As String
      Get
        Return m_expPressed
      End Get
      Set(value As String)
        m_expPressed = value
        m_valPressed = Nothing
      End Set
    End Property

    ''' <summary>
    ''' Re-parses both expression strings and rebuilds the error list from scratch, so messages
    ''' about earlier expressions do not linger. An expression that cannot be turned into a value
    ''' leaves its cache as Nothing and adds one message; if both fail, two messages are stored.
    ''' </summary>
    Public Sub EvaluateExpressions()
      m_exceptions.Clear()

      m_valNormal = GH_Convert.ParseExpression(ExpressionNormal, True).ToGoo()
      m_valPressed = GH_Convert.ParseExpression(ExpressionPressed, True).ToGoo()

      If m_valNormal Is Nothing Then
        m_exceptions.Add([String].Format("表达式:""{0}""无法求值", ExpressionNormal))
      End If

      If m_valPressed Is Nothing Then
        m_exceptions.Add([String].Format("表达式:""{0}""无法求值", ExpressionPressed))
      End If
    End Sub

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Each stored evaluation failure is raised as an error on every solution until the
      ' expressions are re-evaluated without failure.
      For Each e As String In m_exceptions
        AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], e)
      Next
      m_data.Clear()

      ' Exactly one item is output on path {0}: the pressed value while ButtonDown is set,
      ' otherwise the normal value.
      If m_buttonDown Then
        m_data.Append(m_valPressed, New GH_Path(0))
      Else
        m_data.Append(m_valNormal, New GH_Path(0))
      End If
    End Sub

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ButtonObject_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The two exposure flags are combined, so both dropdown and secondary apply.
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{A8B97322-2D53-47cd-905E-B932C3CCD74E}")
      End Get
    End Property

    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Adds two submenus, each holding a text box preloaded with the current expression. Pressing
    ''' Return commits the text, while typing only validates it.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      Dim m_expressionNormal As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "正常状态(&N)")
      Dim m_expressionPressed As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "按压状态(&P)")

      m_expressionNormal.ToolTipText = "表示按钮处于未按压状态时的值"
      m_expressionPressed.ToolTipText = "表示按钮处于已按压状态时的值"

      GH_DocumentObject.Menu_AppendTextItem(m_expressionNormal.DropDown, ExpressionNormal, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_ExpressionNormalKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_ExpressionTextChanged), True)
      GH_DocumentObject.Menu_AppendTextItem(m_expressionPressed.DropDown, ExpressionPressed, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_ExpressionPressedKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_ExpressionTextChanged), True)
    End Sub

    Private Sub Menu_ExpressionNormalKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      ' Only the Return key commits. Undo is recorded first, then the expression is stored,
      ' re-evaluated and the solution expired.
      If e.KeyCode = Keys.[Return] Then
        RecordUndoEvent("按钮表达式")
        ExpressionNormal = sender.Text
        EvaluateExpressions()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_ExpressionPressedKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      If e.KeyCode = Keys.[Return] Then
        RecordUndoEvent("按钮表达式")
        ExpressionPressed = sender.Text
        EvaluateExpressions()
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_ExpressionTextChanged(sender As GH_MenuTextBox, text As String)
      ' Validates while the user types: text that does not parse as an expression turns red,
      ' anything else shows in the normal colour, and nothing is stored.
      If GH_Convert.ParseExpression(text, True).[Type] = GH_ExpressionType.none Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.ControlText
      End If
    End Sub

    ''' <summary>
    ''' Only the two expressions are saved; the pressed state and cached values are not, because
    ''' Read rebuilds them.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetString("ExpressionNormal", ExpressionNormal)
      writer.SetString("ExpressionPressed", ExpressionPressed)

      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' A loaded button always starts released, and its values are re-evaluated from the stored
      ' expressions before the base data is read.
      ButtonDown = False
      ExpressionNormal = reader.GetString("ExpressionNormal")
      ExpressionPressed = reader.GetString("ExpressionPressed")
      EvaluateExpressions()

      Return MyBase.Read(reader)
    End Function

    Private m_buttonDown As Boolean = False
    ''' <summary>
    ''' The default strings are paired with matching ready-made GH_Boolean values, so a new button
    ''' outputs False and True without first calling EvaluateExpressions.
    ''' </summary>
    Private m_expNormal As String = "False"
    Private m_expPressed As String = "True"
    Private m_valNormal As IGH_Goo = New GH_Boolean(False)
    Private m_valPressed As IGH_Goo = New GH_Boolean(True)

    ''' <summary>
    ''' Holds the failure messages filled by EvaluateExpressions and reported by
    ''' CollectVolatileData_Custom; the same list is cleared and reused, never replaced.
    ''' </summary>
    Private ReadOnly m_exceptions As New List(Of String)()

    ''' <summary>
    ''' Remote-panel item that shows the button as a filled bar with its nickname, and keeps it
    ''' pressed while the left mouse button is held.
    ''' </summary>
    Public Class GH_ButtonPublishProxy
      Inherits Grasshopper.GUI.RemotePanel.RcpDocumentObjectItem(Of Grasshopper.Kernel.Special.GH_ButtonObject)

      Public Sub New(owner As GH_ButtonObject)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          Return 20
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)
        G.SmoothingMode = SmoothingMode.None
        ' With no owner, an error frame and message are drawn instead of a state.
        If Owner Is Nothing Then
          Dim _ClientRect As Rectangle = ClientBounds
          Dim errpen As New Pen(ErrorColor, 2.0F)
          G.DrawRectangle(errpen, _ClientRect)
          errpen.Dispose()
          Dim errbrush As New SolidBrush(ErrorColor)
          G.DrawString("按钮失踪", GH_FontServer.StandardBold, errbrush, CType(TextBounds, RectangleF), GH_TextRenderingConstants.NearCenter)
          errbrush.Dispose()
        Else
          Dim brush As SolidBrush
          ' The bar is filled with ActiveColor while pressed and InactiveColor otherwise, then
          ' framed in black.
          If Owner.ButtonDown Then
            brush = New SolidBrush(ActiveColor)
            G.FillRectangle(brush, ClientBounds)
            brush.Dispose()
          Else
            brush = New SolidBrush(InactiveColor)
            G.FillRectangle(brush, ClientBounds)
            brush.Dispose()
          End If

          Dim rectanglePen As New Pen(Color.Black, 2.0F)
          G.DrawRectangle(rectanglePen, ClientBounds)
          rectanglePen.Dispose()
          brush = New SolidBrush(EdgeColor)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, brush, CType(TextBounds, RectangleF), GH_TextRenderingConstants.NearCenter)
          brush.Dispose()
        End If
        G.SmoothingMode = SmoothingMode.HighQuality
      End Sub

      Public Overrides Function MouseDown(e As MouseEventArgs) As GH_ObjectResponse
        If e.Button = MouseButtons.Left Then
          ' A left press inside the client area presses the owner, expires the solution and
          ' returns Capture so the release comes back to this item.
          If ClientBounds.Contains(e.Location) AndAlso Owner IsNot Nothing Then
            Owner.ButtonDown = True

            Owner.ExpireSolution(True)
            Return GH_ObjectResponse.Capture
          End If
        End If

        Return MyBase.MouseDown(e)
      End Function

      Public Overrides Function MouseUp(e As MouseEventArgs) As GH_ObjectResponse
        ' Releases only when the owner is actually pressed, so a stray mouse-up does not trigger
        ' another solution.
        If e.Button = MouseButtons.Left AndAlso Owner IsNot Nothing AndAlso Owner.ButtonDown Then
          Owner.ButtonDown = False

          Owner.ExpireSolution(True)
          Return GH_ObjectResponse.Release
        End If

        Return MyBase.MouseUp(e)
      End Function
    End Class

    Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_ButtonPublishProxy(Me)
    End Function
  End Class
End Namespace
