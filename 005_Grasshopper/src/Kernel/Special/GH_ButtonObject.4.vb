' A momentary button parameter together with its canvas and remote-panel UIs. The parameter holds
' two expression strings and evaluates them into goo values. Each data collection outputs one item
' on path {0}: the pressed value while ButtonDown is True, and the normal value otherwise. Both
' UIs set ButtonDown to True on a left mouse-down over the button and back to False on release,
' expiring the solution each time. Downstream therefore sees the pressed value for the length of
' the press. Evaluation errors are kept in a list and reported as runtime errors on each
' collection.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Plugin
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Canvas attributes with the same name-plus-button layout as the toggle. The button is
  ''' momentary: it is pressed on mouse-down and released on mouse-up, or on a captured move without
  ''' the left button held.
  ''' </summary>
  Public Class GH_ButtonObjectAttributes
    Inherits GH_Attributes(Of GH_ButtonObject)

    Public Sub New(owner As GH_ButtonObject)
      MyBase.New(owner)
      PerformLayout()
    End Sub

    Dim m_name As RectangleF
    Dim m_button As RectangleF
    ''' <summary>
    ''' True between a press on this canvas button and its release; RespondToMouseUp and
    ''' RespondToMouseMove use it to decide whether to release.
    ''' </summary>
    Dim m_captured As Boolean = False

    Protected Overrides Sub Layout()
      Pivot = GH_Convert.ToPoint(Pivot)
      Dim min_name_wid As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted)
      Dim min_btn_wid As Integer = 50
      ' Example: a nickname 24 wide gives a 40-wide name cell next to the 50-wide button cell, for
      ' Bounds of 90x22; after the 2-unit inset the button is 46x18.
      min_name_wid += 16

      Dim rec0 = New RectangleF(Pivot.X, Pivot.Y, min_name_wid, 22)
      m_name = rec0
      Dim rec1 = New RectangleF(rec0.Right, rec0.Top, min_btn_wid, rec0.Height)
      m_button = rec1
      Bounds = RectangleF.Union(rec0, rec1)

      m_name.Inflate(-2, -2)
      m_button.Inflate(-2, -2)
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
        e.Title = "Button"
        e.Text = "Click here to toggle the Button state"
        ' The description lists both expressions, one per line.
        e.Description = String.Format("Normal:  {0}", Owner.ExpressionNormal) & System.Environment.NewLine & _
                        String.Format("Pressed: {0}", Owner.ExpressionPressed)
      Else

        MyBase.SetupTooltip(point, e)
      End If
    End Sub

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = System.Windows.Forms.MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        m_captured = True
        Owner.ButtonDown = True
        Owner.ExpireSolution(True)
        ' Capture is returned after the press; the later mouse-up or move handler clears the flags
        ' and returns Release.
        Return GH_ObjectResponse.Capture
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Releases when either flag is set, whichever mouse button came up and wherever, so a press
      ' begun from the remote panel is also reset here.
      If (Owner.ButtonDown Or m_captured) Then
        m_captured = False
        Owner.ButtonDown = False
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Release
      End If

      Return MyBase.RespondToMouseUp(sender, e)
    End Function


    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' A captured move without the left button held is treated like a release: the press is reset
      ' and Release is returned.
      If (m_captured And e.Button <> System.Windows.Forms.MouseButtons.Left) Then
        m_captured = False
        Owner.ButtonDown = False
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Release
      End If

      Return MyBase.RespondToMouseMove(sender, e)
    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      Select Case channel

        Case GH_CanvasChannel.Objects
          Dim vp As GH_Viewport = canvas.Viewport
          If (vp.IsVisible(Bounds, 10)) Then
            ' Zoom here is the fade alpha for the nickname text, not the viewport zoom.
            Dim Zoom As Integer = GH_Canvas.ZoomFadeLow
            Dim col = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)
            Dim capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
            capsule.Font = GH_FontServer.StandardAdjusted
            capsule.AddOutputGrip(OutputGrip.Y)
            capsule.Render(graphics, Selected, Owner.Locked, True)
            capsule.Dispose()

            If (Owner.NickName.Length > 0) Then
              canvas.SetSmartTextRenderingHint()
              '  Draw nickname
              Dim txt = New SolidBrush(Color.FromArgb(Zoom, col.Text))
              graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, txt, m_name, GH_TextRenderingConstants.CenterCenter)
              txt.Dispose()
            End If

            Dim cpn = GH_Skin.palette_black_standard
            ' The button uses the black palette. A pressed button fills its outline with a
            ' vertical gradient from the palette fill to that fill offset by 100; an unpressed one
            ' gets the normal background and highlight. Outlines are drawn on top in both cases.
            Dim capsule1 = GH_Capsule.CreateCapsule(m_button, GH_Palette.Black, 1, 9)
            capsule1.RenderEngine.RenderGrips(graphics)
            If (Owner.ButtonDown) Then
              Dim bg = New LinearGradientBrush(capsule1.Box, GH_GraphicsUtil.OffsetColour(cpn.Fill, 0), GH_GraphicsUtil.OffsetColour(cpn.Fill, 100), LinearGradientMode.Vertical)
              graphics.FillPath(bg, capsule1.OutlineShape)
              bg.Dispose()
            Else
              capsule1.RenderEngine.RenderBackground(graphics, canvas.Viewport.Zoom, cpn)
              capsule1.RenderEngine.RenderHighlight(graphics)
            End If
            capsule1.RenderEngine.RenderOutlines(graphics, canvas.Viewport.Zoom, cpn)

            capsule1.Dispose()
          End If
      End Select
    End Sub
  End Class

  Public Class GH_ButtonObject
    Inherits GH_Param(Of IGH_Goo)
    Implements IRcpAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Button", "Button", "Button object with two values", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ButtonObjectAttributes(Me)
    End Sub

    ''' <summary>
    ''' Current press state; both UIs set it, and CollectVolatileData_Custom reads it to choose the
    ''' output value.
    ''' </summary>
    Dim m_buttonDown As Boolean = False

    Public Property ButtonDown() As Boolean
      Get
        Return m_buttonDown
      End Get
      Set(value As Boolean)
        m_buttonDown = value
      End Set
    End Property

    Dim m_expNormal As String = "False" 'This is the expression for the "normal" state of the button
    Dim m_expPressed As String = "True"
    ''' <summary>
    ''' The evaluated values start as False and True, matching the default expressions, so a new
    ''' button has output before EvaluateExpressions runs.
    ''' </summary>
    Dim m_valNormal As IGH_Goo = New GH_Boolean(False)
    Dim m_valPressed As IGH_Goo = New GH_Boolean(True)
    ''' <summary>
    ''' Messages from the last EvaluateExpressions; they are cleared at the start of each
    ''' evaluation.
    ''' </summary>
    Dim m_exceptions As List(Of String) = New List(Of String)()

    ''' <summary>
    ''' The expression to be evaluated to provide our unpressed state
    ''' </summary>
    Public Property ExpressionNormal() As String
      Get
        Return m_expNormal
      End Get
      Set(value As String)
        m_expNormal = value
        ' Setting an expression drops the cached value, which stays Nothing until
        ' EvaluateExpressions runs; the menu handlers and Read call it right after setting.
        m_valNormal = Nothing
      End Set
    End Property

    ''' <summary>
    ''' The expression to be evaluated to provide our pressed state
    ''' </summary>
    Public Property ExpressionPressed() As String
      Get
        Return m_expPressed
      End Get
      Set(value As String)
        m_expPressed = value
        m_valPressed = Nothing
      End Set
    End Property

    Public Sub EvaluateExpressions()
      m_exceptions.Clear()


      ' Both expressions are parsed again together, and a ToGoo result of Nothing is recorded as
      ' an error. Example: if only the pressed expression fails, m_valPressed is Nothing and one
      ' message is added.
      m_valNormal = GH_Convert.ParseExpression(ExpressionNormal, True).ToGoo()
      m_valPressed = GH_Convert.ParseExpression(ExpressionPressed, True).ToGoo()
      If (m_valNormal Is Nothing) Then
        m_exceptions.Add(String.Format("Expression: ""{0}"" could not be evaluated", ExpressionNormal))
      End If

      If (m_valPressed Is Nothing) Then
        m_exceptions.Add(String.Format("Expression: ""{0}"" could not be evaluated", ExpressionPressed))
      End If
    End Sub

    Protected Overloads Overrides Sub CollectVolatileData_Custom()
      ' Each stored evaluation error becomes an Error runtime message on every collection until
      ' the next evaluation clears the list.
      For Each expc In m_exceptions
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, expc)
      Next

      m_data.Clear()

      ' Exactly one item goes on path {0}: whatever the last evaluation produced for the current
      ' state, Nothing included.
      If (ButtonDown) Then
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
        Return GH_ParamData.local 'Object generates internally
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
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

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      Dim mi_normal As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Normal state")
      Dim mi_depressed As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Pressed state")

      mi_normal.ToolTipText = "Represents the value of the button in the unpressed state"
      mi_depressed.ToolTipText = "Represents the value of the button in the depressed state"

      ' Both text items share the TextChanged handler, which colours the text as it is typed; each
      ' has its own KeyDown handler that commits on Enter.
      GH_DocumentObject.Menu_AppendTextItem(mi_normal.DropDown, Me.ExpressionNormal, AddressOf Menu_ExpressionNormalKeyDown, AddressOf Menu_ExpressionTextChanged, True)
      GH_DocumentObject.Menu_AppendTextItem(mi_depressed.DropDown, Me.ExpressionPressed, AddressOf Menu_ExpressionPressedKeyDown, AddressOf Menu_ExpressionTextChanged, True)
    End Sub

    Private Sub Menu_ExpressionNormalKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      If (e.KeyCode <> Keys.Enter) Then
        Return
      End If

      ' Undo is recorded before the change. The expression is then evaluated again so the cached
      ' value matches, and the solution is expired so the new output is collected.
      RecordUndoEvent("Button Expression")
      Me.ExpressionNormal = sender.Text
      Me.EvaluateExpressions()
      Me.ExpireSolution(True)
    End Sub

    Private Sub Menu_ExpressionPressedKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      If (e.KeyCode <> Keys.Enter) Then
        Return
      End If

      RecordUndoEvent("Button Expression")
      Me.ExpressionPressed = sender.Text
      Me.EvaluateExpressions()
      Me.ExpireSolution(True)
    End Sub

    Private Sub Menu_ExpressionTextChanged(sender As GH_MenuTextBox, text As String)
      Dim expression = GH_Convert.ParseExpression(text, True)
      ' Only the text colour changes here: red when the text does not parse and the normal colour
      ' otherwise. Nothing is committed until Enter.
      If (expression.Type = ExpressionType.Invalid) Then
        TryCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      Else
        TryCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.ControlText
      End If
    End Sub

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Only the expression strings are stored; Read evaluates them again to rebuild the values.
      writer.SetString("ExpressionNormal", Me.ExpressionNormal)
      writer.SetString("ExpressionPressed", Me.ExpressionPressed)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' A loaded button always starts unpressed.
      Me.ButtonDown = False
      Me.ExpressionNormal = reader.GetString("ExpressionNormal")
      Me.ExpressionPressed = reader.GetString("ExpressionPressed")

      ' Evaluation comes after both setters, because each setter clears its cached value.
      Me.EvaluateExpressions()

      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' A remote panel row that uses its whole client area as the button. A left mouse-down presses
    ''' it and a left mouse-up releases it.
    ''' </summary>
    Public Class GH_ButtonPublishProxy
      Inherits RemotePanel.RcpDocumentObjectItem(Of GH_ButtonObject)

      Sub New(owner As GH_ButtonObject)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' Row height is 20 units, scaled by UiAdjust.
          Return Global_Proc.UiAdjust(20)
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)

        G.SmoothingMode = SmoothingMode.None

        If (Owner Is Nothing) Then
          Dim r As Rectangle = Me.ClientBounds
          Dim e As New Pen(RemotePanel.RcpItem.ErrorHint, 2.0F)
          G.DrawRectangle(e, r)
          e.Dispose()

          Dim t As New SolidBrush(RemotePanel.RcpItem.ErrorHint)
          G.DrawString("Button missing", GH_FontServer.StandardBold, t, Me.TextBounds, GH_TextRenderingConstants.NearCenter)
          t.Dispose()
        Else

          Dim fill As Color = RemotePanel.RcpItem.NormalFill
          Dim edge As Color = RemotePanel.RcpItem.NormalEdge

          ' While pressed, the row switches to the active fill and edge colours.
          If (Owner.ButtonDown) Then
            fill = RemotePanel.RcpItem.ActiveFill
            edge = RemotePanel.RcpItem.ActiveEdge
          End If

          Dim br As Brush = New SolidBrush(fill)
          G.FillRectangle(br, Me.ClientBounds)
          br.Dispose()

          Dim ep As Pen = New Pen(edge, 2.0F)
          G.DrawRectangle(ep, Me.ClientBounds)
          ep.Dispose()

          Dim t As New SolidBrush(edge)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, t, Me.TextBounds, GH_TextRenderingConstants.NearCenter)
          t.Dispose()

        End If

        G.SmoothingMode = SmoothingMode.HighQuality

      End Sub

      Public Overrides Function MouseDown(e As MouseEventArgs) As GH_ObjectResponse
        If (e.Button = MouseButtons.Left) Then
          If (Me.ClientBounds.Contains(e.Location)) Then
            ' Without an owner the press falls through to the base handler.
            If (Not Owner Is Nothing) Then
              Owner.ButtonDown = True
              Owner.ExpireSolution(True)
              Return GH_ObjectResponse.Capture
            End If
          End If
        End If

        Return MyBase.MouseDown(e)
      End Function

      Public Overrides Function MouseUp(e As MouseEventArgs) As GH_ObjectResponse
        If (e.Button = MouseButtons.Left) Then
          ' Releases only while still pressed, so a left mouse-up with no earlier press goes to
          ' the base handler.
          If (Not Owner Is Nothing AndAlso Owner.ButtonDown) Then
            Owner.ButtonDown = False
            Owner.ExpireSolution(True)
            Return GH_ObjectResponse.Release
          End If
        End If

        Return MyBase.MouseUp(e)
      End Function
    End Class

    ''' <summary>
    ''' Edition: Provide an alternative "PublishRcpItem" that allows the user to press the
    ''' button and release the button.
    ''' </summary>
    Public Function PublishRcpItem() As RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      ' Each call creates a new proxy bound to this button.
      Return New GH_ButtonPublishProxy(Me)
    End Function
  End Class
End Namespace
