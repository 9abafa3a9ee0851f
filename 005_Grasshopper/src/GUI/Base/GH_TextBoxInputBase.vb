' Hosts a temporary in-place text editor over the rectangle given by Bounds. ShowTextInputBox maps
' Bounds through a transform into the owner control's coordinates and places a bordered panel
' there. The panel holds a centred TextBox and two icon boxes at its right edge. Enter, the OK box
' or RespondToEnter reads the text, closes the editor, and only then passes the text to the
' subclass through HandleTextInputAccepted. Escape, the Error box, RespondToEscape or loss of
' focus just close it. All of these routes share the panel, text box and scaled-font fields, which
' HideTextInputBox unhooks and releases.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Base
  Public MustInherit Class GH_TextBoxInputBase : Implements IGH_ToolstripItemKeyHandler

#Region " Private Members "
    Private _font As Font
    Private _ownerControl As Control
    Private _inputPanel As GH_DoubleBufferedPanel
    Private _inputTextBox As TextBox
    Private _scaledFont As Font

    Private _bounds As Rectangle
    ''' <summary>
    ''' -1 when the pointer is over neither box, 0 over the Error box from PanelBox0 and 1 over the
    ''' OK box from PanelBox1; the paint handler reads it to choose which box to highlight.
    ''' </summary>
    Private _buttonHover As Integer = -1

#End Region

#Region " Properties "
    <Browsable(False)>
    Public Overridable Property Bounds As Rectangle
      Get
        Return _bounds
      End Get
      Set(value As Rectangle)
        _bounds = value
      End Set
    End Property

    Public Overridable Property Font As Font
      Get
        ' Falls back to the standard control font when none was set, so readers of Font never get
        ' Nothing.
        Return If(_font Is Nothing, Control.DefaultFont, _font)
      End Get
      Set(value As Font)
        _font = value
      End Set
    End Property

    ''' <summary>
    ''' True only while a panel exists and is not disposed; the click and toolstrip key handlers
    ''' check it before reaching into the panel's Controls.
    ''' </summary>
    Public ReadOnly Property IsTextInput As Boolean
      Get
        If _inputPanel Is Nothing Then Return False
        If _inputPanel.IsDisposed Then Return False
        Return True
      End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Can be called when no editor is open: stale references to disposed controls are cleared
    ''' first, and the method returns early if either control is absent.
    ''' </summary>
    Public Sub HideTextInputBox()

      If _inputPanel IsNot Nothing AndAlso _inputPanel.IsDisposed Then
        _inputPanel = Nothing
      End If
      If _inputTextBox IsNot Nothing AndAlso _inputTextBox.IsDisposed Then
        _inputTextBox = Nothing
      End If

      If _inputPanel Is Nothing OrElse _inputTextBox Is Nothing Then Return

      ' Every handler attached in ShowTextInputBox is detached here before the panel is disposed.
      If _inputTextBox IsNot Nothing Then
        RemoveHandler _inputTextBox.LostFocus, AddressOf TextOverrideLostFocus
        RemoveHandler _inputTextBox.KeyDown, AddressOf TextOverrideKeyDown
        RemoveHandler _inputTextBox.TextChanged, AddressOf TextOverrideTextChanged
      End If

      If _inputPanel IsNot Nothing Then
        RemoveHandler _inputPanel.MouseLeave, AddressOf TextOverridePanelMouseLeave
        RemoveHandler _inputPanel.MouseMove, AddressOf TextOverridePanelMouseMove
        RemoveHandler _inputPanel.MouseClick, AddressOf TextOverridePanelMouseClick
        RemoveHandler _inputPanel.Paint, AddressOf TextOverridePanelPaint
      End If

      If _inputPanel.Parent IsNot Nothing Then
        If _inputPanel IsNot Nothing Then
          _inputPanel.Hide()
        End If
        If _inputPanel IsNot Nothing Then
          _inputPanel.Parent.Controls.Remove(_inputPanel)
        End If
      End If

      ' Disposing the panel also disposes its child text box; _inputTextBox stays set, and the
      ' IsDisposed check at the top clears it on the next call.
      _inputPanel.Dispose()
      _inputPanel = Nothing
      ' A scaled font exists only when ShowTextInputBox built one for a non-unit transform, and it
      ' is released here along with the panel.
      If _scaledFont IsNot Nothing Then
        _scaledFont.Dispose()
        _scaledFont = Nothing
      End If

      ' Returning focus to the owner sends keyboard input back to it once the editor is gone.
      If _ownerControl IsNot Nothing Then
        _ownerControl.Select()
      End If
    End Sub
    ''' <summary>
    ''' The overloads fill in defaults: limitToBoundary True, an identity transform, and a
    ''' single-line box.
    ''' </summary>
    Public Sub ShowTextInputBox(owner As Control, content As String, selectContent As Boolean)
      ShowTextInputBox(owner, content, selectContent, True)
    End Sub
    Public Sub ShowTextInputBox(owner As Control, content As String, selectContent As Boolean, limitToBoundary As Boolean)
      ShowTextInputBox(owner, content, selectContent, limitToBoundary, New Matrix())
    End Sub
    Public Sub ShowTextInputBox(owner As Control, content As String, selectContent As Boolean, limitToBoundary As Boolean, transform As Matrix)
      ShowTextInputBox(owner, content, selectContent, limitToBoundary, False, transform)
    End Sub
    ''' <summary>
    ''' Friend, so only code in this assembly can ask for a multiline editor.
    ''' </summary>
    Friend Sub ShowTextInputBox(owner As Control, content As String, selectContent As Boolean, limitToBoundary As Boolean, multiline As Boolean, transform As Matrix)
      ' Any open editor is closed first, so each instance has at most one panel at a time.
      HideTextInputBox()

      If owner Is Nothing Then Throw New ArgumentNullException("owner")
      If content Is Nothing Then content = String.Empty
      If transform Is Nothing Then transform = New Matrix()

      _ownerControl = owner

      ' Only two opposite corners are mapped, giving an axis-aligned rectangle. Example: Bounds
      ' (10,20,100,30) under a 2x scale with a (5,5) offset maps to corners (25,45) and (225,105).
      Dim reference = New PointF() {New PointF(Me.Bounds.X, Me.Bounds.Y), New PointF(Me.Bounds.Right, Me.Bounds.Bottom)}
      transform.TransformPoints(reference)

      Dim input_bounds = GH_Convert.ToRectangle(RectangleF.FromLTRB(reference(0).X, reference(0).Y, reference(1).X, reference(1).Y))

      ' Clipping keeps the panel inside the owner's client area; with no overlap the method
      ' returns without building an editor, and IsTextInput stays False.
      If limitToBoundary Then
        input_bounds.Intersect(owner.ClientRectangle)
        If input_bounds.IsEmpty Then Return
      End If

      ' Grows the rectangle by one pixel on every side, so the FixedSingle border sits just
      ' outside the mapped bounds.
      input_bounds.X -= 1
      input_bounds.Y -= 1
      input_bounds.Width += 2
      input_bounds.Height += 2

      _inputPanel = New GH_DoubleBufferedPanel With {
        .Dock = DockStyle.None,
        .BorderStyle = BorderStyle.FixedSingle
      }
      _inputPanel.SetBounds(input_bounds.X, input_bounds.Y, input_bounds.Width, input_bounds.Height)
      _inputPanel.BackColor = SystemColors.Window

      _inputTextBox = New TextBox() With {
        .Dock = DockStyle.Fill,
        .BorderStyle = BorderStyle.None,
        .TextAlign = HorizontalAlignment.Center
      }
      If multiline Then
        _inputTextBox.Multiline = True
        _inputTextBox.AcceptsReturn = True
        _inputTextBox.WordWrap = True
      End If

      _inputTextBox.Text = content
      ' Either selects everything for replacement or puts the caret after the last character.
      If selectContent Then
        _inputTextBox.SelectAll()
      Else
        _inputTextBox.SelectionStart = _inputTextBox.Text.Length
      End If

      ' Only the first matrix element (the X scale under a plain scale) sizes the font. Example: a
      ' 9pt font under a 2x zoom becomes 18pt.
      If transform.Elements(0).Equals(1.0F) Then
        _inputTextBox.Font = Font
      Else
        Dim size = Font.SizeInPoints * transform.Elements(0)
        Dim font_x As Font = Kernel.GH_FontServer.NewFont(Font, size)
        ' Held in _scaledFont so HideTextInputBox can dispose it; the unscaled Font is never
        ' disposed here.
        _scaledFont = font_x
        _inputTextBox.Font = font_x
      End If

      ' The 40-unit right padding reserves room for the two 20-unit icon boxes, so the text box
      ' does not cover them.
      If multiline Then
        _inputPanel.Padding = New Padding(0, 0, Global_Proc.UiAdjust(40), 0)
      Else
        ' The spare height is split to centre the single-line box vertically, with any odd pixel
        ' going to the bottom. Example: height 30 and preferred height 19 give pad 11, top 5,
        ' bottom 6.
        Dim pad_y = input_bounds.Height - _inputTextBox.PreferredHeight
        Dim top = Convert.ToInt32(Math.Floor(0.5 * pad_y))
        Dim bottom = pad_y - top

        _inputPanel.Padding = New Padding(0, top, Global_Proc.UiAdjust(40), bottom)
      End If

      _inputPanel.Controls.Add(_inputTextBox)
      owner.Controls.Add(_inputPanel)

      AddHandler _inputPanel.MouseLeave, AddressOf TextOverridePanelMouseLeave
      AddHandler _inputPanel.MouseMove, AddressOf TextOverridePanelMouseMove
      AddHandler _inputPanel.MouseClick, AddressOf TextOverridePanelMouseClick
      AddHandler _inputPanel.Paint, AddressOf TextOverridePanelPaint

      AddHandler _inputTextBox.LostFocus, AddressOf TextOverrideLostFocus
      AddHandler _inputTextBox.KeyDown, AddressOf TextOverrideKeyDown
      AddHandler _inputTextBox.TextChanged, AddressOf TextOverrideTextChanged

      ' Focus sends typing to the box, and lets LostFocus close the editor later when the user
      ' clicks elsewhere.
      _inputTextBox.Focus()
    End Sub
    Private Sub TextOverrideLostFocus(sender As Object, e As EventArgs)
      HideTextInputBox()

    End Sub
    Private Sub TextOverrideTextChanged(sender As Object, e As EventArgs)
    End Sub
    ''' <summary>
    ''' Shared by real keystrokes and by the synthetic Enter and Escape sent from box clicks and the
    ''' toolstrip handlers.
    ''' </summary>
    Private Sub TextOverrideKeyDown(sender As Object, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim tb = DirectCast(sender, TextBox)
          ' In a box that accepts Return, Ctrl+Enter is left unhandled for the TextBox itself,
          ' while plain Enter still accepts.
          If tb.AcceptsReturn AndAlso e.Control Then Return
          e.Handled = True
          ' The text is read before HideTextInputBox disposes the box, and the editor is already
          ' gone when the subclass handler runs.
          Dim text = tb.Text
          HideTextInputBox()
          HandleTextInputAccepted(text)
        Case Keys.Cancel, Keys.Escape
          e.Handled = True
          HideTextInputBox()

      End Select
    End Sub
    ''' <summary>
    ''' Drops the hover highlight when the pointer leaves, repainting only if a box was highlighted.
    ''' </summary>
    Private Sub TextOverridePanelMouseLeave(sender As Object, e As EventArgs)
      If _buttonHover <> -1 Then
        Dim panel = DirectCast(sender, GH_DoubleBufferedPanel)
        _buttonHover = -1
        panel.Invalidate()
      End If
    End Sub
    Private Sub TextOverridePanelMouseMove(sender As Object, e As MouseEventArgs)
      ' Hover changes only with no button held, so dragging across the panel keeps the current
      ' highlight.
      If e.Button <> MouseButtons.None Then Return

      Dim panel = DirectCast(sender, Control)
      Dim b0 = PanelBox0(panel.ClientRectangle)
      Dim b1 = PanelBox1(panel.ClientRectangle)

      If b0.Contains(e.Location) Then
        If _buttonHover <> 0 Then
          _buttonHover = 0
          panel.Invalidate()
        End If
      ElseIf b1.Contains(e.Location) Then
        If _buttonHover <> 1 Then
          _buttonHover = 1
          panel.Invalidate()
        End If
      Else
        If _buttonHover <> -1 Then
          _buttonHover = -1
          panel.Invalidate()
        End If
      End If
    End Sub
    ''' <summary>
    ''' Clears to the background, fills and outlines the hovered box, then draws both icons on top.
    ''' Each box shrinks by one pixel because DrawRectangle's outline extends one pixel past the
    ''' given width and height.
    ''' </summary>
    Private Sub TextOverridePanelPaint(sender As Object, e As PaintEventArgs)
      Dim panel = DirectCast(sender, Control)
      Dim b0 = PanelBox0(panel.ClientRectangle)
      Dim b1 = PanelBox1(panel.ClientRectangle)

      e.Graphics.Clear(panel.BackColor)
      Select Case _buttonHover
        Case 0
          Dim box = b0
          box.Width -= 1
          box.Height -= 1

          Dim brush = GH_GraphicsUtil.HighlightBrush()
          Dim pen = GH_GraphicsUtil.HighlightPen()

          e.Graphics.FillRectangle(brush, box)
          e.Graphics.DrawRectangle(pen, box)

          brush.Dispose()
          pen.Dispose()

        Case 1
          Dim box = b1
          box.Width -= 1
          box.Height -= 1

          Dim brush = GH_GraphicsUtil.HighlightBrush()
          Dim pen = GH_GraphicsUtil.HighlightPen()

          e.Graphics.FillRectangle(brush, box)
          e.Graphics.DrawRectangle(pen, box)

          brush.Dispose()
          pen.Dispose()

      End Select

      GH_GraphicsUtil.RenderIcon(e.Graphics, b0, My.Resources.Res_SignalIcons.Error_16x16)
      GH_GraphicsUtil.RenderIcon(e.Graphics, b1, My.Resources.Res_SignalIcons.OK_16x16)
    End Sub
    Private Sub TextOverridePanelMouseClick(sender As Object, e As MouseEventArgs)
      If e.Button <> MouseButtons.Left Then Return
      ' The editor may already be closed; Controls(0) is the text box only while the panel exists.
      If Not Me.IsTextInput Then Return

      Dim panel = DirectCast(sender, Control)
      Dim b0 = PanelBox0(panel.ClientRectangle)
      Dim b1 = PanelBox1(panel.ClientRectangle)

      ' Clicks are routed through TextOverrideKeyDown as Escape or Enter, so the boxes behave
      ' exactly like the keys; the two boxes don't overlap, so at most one fires.
      If b0.Contains(e.Location) Then
        Dim e_key = New KeyEventArgs(Keys.Escape)
        TextOverrideKeyDown(_inputPanel.Controls(0), e_key)
      End If

      If b1.Contains(e.Location) Then
        Dim e_key = New KeyEventArgs(Keys.Enter)
        TextOverrideKeyDown(_inputPanel.Controls(0), e_key)
      End If
    End Sub

    ''' <summary>
    ''' The rightmost 20-unit, full-height strip of the client area, where the Error icon is drawn.
    ''' </summary>
    Private Function PanelBox0(client As Rectangle) As Rectangle
      Dim box = client
      box.Width = Global_Proc.UiAdjust(20)
      box.X = client.Right - Global_Proc.UiAdjust(20)

      Return box
    End Function
    ''' <summary>
    ''' The same strip shifted left by its own width, where the OK icon is drawn. Example: with
    ''' client width 200 and UiAdjust(20) = 20, PanelBox0 starts at X 180 and PanelBox1 at X 160.
    ''' </summary>
    Private Function PanelBox1(client As Rectangle) As Rectangle
      Dim box = PanelBox0(client)
      box.X -= box.Width
      Return box
    End Function

    ''' <summary>
    ''' Receives the accepted text after the editor has already been torn down.
    ''' </summary>
    Protected MustOverride Sub HandleTextInputAccepted(text As String)

#End Region

    ''' <summary>
    ''' Returns Ignored when no editor is open; otherwise it accepts the text and returns
    ''' MaintainMenu.
    ''' </summary>
    Public Function RespondToEnter() As GH_ToolstripItemKeyHandlerResult Implements IGH_ToolstripItemKeyHandler.RespondToEnter
      If Not IsTextInput Then Return GH_ToolstripItemKeyHandlerResult.Ignored
      Dim e_key = New KeyEventArgs(Keys.Enter)
      TextOverrideKeyDown(_inputPanel.Controls(0), e_key)
      Return GH_ToolstripItemKeyHandlerResult.MaintainMenu
    End Function

    ''' <summary>
    ''' Mirrors RespondToEnter, but cancels the edit instead of accepting it.
    ''' </summary>
    Public Function RespondToEscape() As GH_ToolstripItemKeyHandlerResult Implements IGH_ToolstripItemKeyHandler.RespondToEscape
      If Not IsTextInput Then Return GH_ToolstripItemKeyHandlerResult.Ignored
      Dim e_key = New KeyEventArgs(Keys.Escape)
      TextOverrideKeyDown(_inputPanel.Controls(0), e_key)
      Return GH_ToolstripItemKeyHandlerResult.MaintainMenu
    End Function
  End Class

End Namespace
