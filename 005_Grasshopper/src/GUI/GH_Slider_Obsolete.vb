' Draws a horizontal slider in one user control and turns mouse drags, clicks and typed numbers
' into a value between Min and Max. OnPaintBackground does the drawing: a rail with ticks, and a
' grip whose width comes from measuring formatted numbers and whose position comes from the
' value's fraction of the range. Mouse handlers set Value from the pointer and raise ValueChanged,
' flagged as intermediate while a left drag is under way. Focus goes to an embedded text box
' parked off-screen. Whether txtInput.Right is above zero marks text entry as shown or hidden, and
' ShowTextInput and HideTextInput move the box in and out of view.
Imports System.ComponentModel

Namespace Grasshopper.GUI
  Partial Public Class GH_Slider_Obsolete
    Inherits UserControl

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SendMessage(ByVal hWnd As System.IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The text box starts parked left of the client area with zero width, so its Right is -100 and
    ''' every visibility check treats text entry as hidden.
    ''' </summary>
    Public Sub New()
      InitializeComponent()

      SetStyle(ControlStyles.Selectable, True)
      txtInput.Left = -100
      txtInput.Top = 0
      txtInput.Width = 0
    End Sub
    Private m_min As Double = 0.0
    Private m_max As Double = 1.0
    Private m_val As Double = 0.5
    ''' <summary>
    ''' Number of tick intervals on the rail; ComputeTicks makes one more tick than this, so the
    ''' default 10 gives 11 ticks.
    ''' </summary>
    Private m_tf As Integer = 10
    Private m_numericformat As String = "##0.00"
    Private m_displayformat As String = "{0}"
    Private m_inputmode As GH_SliderInputMode = GH_SliderInputMode.None
    Private m_drawrail As Boolean = True
    Private m_gripback As Color = SystemColors.Window
    Private m_gripfore As Color = SystemColors.WindowText
    Public Property Min() As Double
      Get
        Return m_min
      End Get
      Set(ByVal value As Double)
        m_min = value
      End Set
    End Property
    Public Property Max() As Double
      Get
        Return m_max
      End Get
      Set(ByVal value As Double)
        m_max = value
      End Set
    End Property
    ''' <summary>
    ''' Setting Value repaints at once but does not clamp to Min and Max; the mouse and text-entry
    ''' paths clamp before assigning.
    ''' </summary>
    Public Property Value() As Double
      Get
        Return m_val
      End Get
      Set(ByVal value As Double)
        m_val = value
        Refresh()
      End Set
    End Property
    ''' <summary>
    ''' Unlike Value, this setter stores the number without repainting, so the grip keeps showing
    ''' the old value until something else redraws.
    ''' </summary>
    Public Property ValueF() As Single
      Get
        Return Convert.ToSingle(m_val)
      End Get
      Set(ByVal value As Single)
        m_val = value
      End Set
    End Property
    Public Property NumericFormat() As String
      Get
        Return m_numericformat
      End Get
      Set(ByVal value As String)
        m_numericformat = value
      End Set
    End Property
    Public Property DisplayFormat() As String
      Get
        Return m_displayformat
      End Get
      Set(ByVal value As String)
        m_displayformat = value
      End Set
    End Property
    Public Property GripBackColor() As Color
      Get
        Return m_gripback
      End Get
      Set(ByVal value As Color)
        m_gripback = value
      End Set
    End Property
    Public Property GripForeColor() As Color
      Get
        Return m_gripfore
      End Get
      Set(ByVal value As Color)
        m_gripfore = value
      End Set
    End Property
    Public Property DrawRail() As Boolean
      Get
        Return m_drawrail
      End Get
      Set(ByVal value As Boolean)
        m_drawrail = value
      End Set
    End Property
    Public Property TickFrequency() As Integer
      Get
        Return m_tf
      End Get
      Set(ByVal value As Integer)
        m_tf = Math.Max(value, 2)
      End Set
    End Property
    Public Property TextInputMode() As GH_SliderInputMode
      Get
        Return m_inputmode
      End Get
      Set(ByVal value As GH_SliderInputMode)
        m_inputmode = value
      End Set
    End Property

    ''' <summary>
    ''' Measures the formatted text of Min minus pi and Max plus pi, keeps the larger width and
    ''' height, and pads them by 6 and 1 pixels. The grip size depends only on the range, formats
    ''' and font, not on the current value, so it stays constant while dragging.
    ''' </summary>
    Private Function ComputeTagSize() As Size
      Dim lower As SizeF = Grasshopper.Kernel.GH_FontServer.MeasureString(String.Format(DisplayFormat, (Min - Math.PI).ToString(NumericFormat)), Font)
      Dim upper As SizeF = Grasshopper.Kernel.GH_FontServer.MeasureString(String.Format(DisplayFormat, (Max + Math.PI).ToString(NumericFormat)), Font)
      Dim wid As Single = Math.Max(lower.Width, upper.Width)
      Dim hei As Single = Math.Max(lower.Height, upper.Height)
      Return New Size(Math.Floor(wid) + 6, Math.Floor(hei) + 1)
    End Function
    ''' <summary>
    ''' Fraction of the range covered by Value; for example, Min 10, Max 20 and Value 15 give
    ''' (15-10)/(20-10) = 0.5. An empty range returns 0 instead of dividing by zero, and a Value
    ''' outside the range gives a fraction below 0 or above 1.
    ''' </summary>
    Private Function ComputeParam() As Double
      If Max = Min Then Return 0.0

      Dim d As Double = Value
      Return (d - Min) / (Max - Min)
    End Function
    ''' <summary>
    ''' The client rectangle is shrunk by 1 pixel per side and 1 more at the bottom; the grip takes
    ''' the tag width, and its height is capped at tag height plus 4 and centred. For a 102-pixel
    ''' client, a 40-pixel tag and parameter 0.5: the domain is 100 wide at X 1, the travel is
    ''' 100-5-40 = 55, CInt(27.5) rounds to 28, plus 2 gives 30, so the grip starts at X 31.
    ''' </summary>
    Private Function ComputeGrip() As Rectangle
      Dim domain As Rectangle = ClientRectangle
      domain.Inflate(-1, -1)
      domain.Height -= 1

      Dim tag_size As Size = ComputeTagSize()
      Dim grip As Rectangle = domain
      grip.Width = tag_size.Width
      If grip.Height > (tag_size.Height + 4) Then
        grip.Height = tag_size.Height + 4
        grip.Y = domain.Height \ 2 - grip.Height \ 2
      End If

      Dim off As Integer = CInt((domain.Width - 5 - grip.Width) * ComputeParam()) + 2
      grip.Offset(off, 0)
      Return grip
    End Function
    ''' <summary>
    ''' Returns a zero-height line across the vertical middle, inset on both sides by half the tag
    ''' width plus 2, so a 40-pixel tag gives a 22-pixel inset. Both the ticks and ComputeValueAt
    ''' use this line, not the grip domain.
    ''' </summary>
    Private Function ComputeRail() As Rectangle
      Dim sz As Size = ComputeTagSize()
      Dim pad As Integer = CInt(2.0 + sz.Width / 2.0)

      Dim y As Integer = ClientRectangle.Y + ClientSize.Height \ 2
      Return Rectangle.FromLTRB(ClientRectangle.X + pad, y, ClientRectangle.Right - pad, y)
    End Function
    ''' <summary>
    ''' Spreads m_tf + 1 positions evenly from domain.X to domain.X + domain.Width + 1. With 10
    ''' intervals and a rail at X 22 that is 56 wide, tick 5 lands at 22 + 0.5 * 57 = 50.5, which
    ''' CInt rounds to 50.
    ''' </summary>
    Private Function ComputeTicks(ByVal domain As Rectangle) As Integer()
      Dim ticks(0 To m_tf) As Integer

      For i As Integer = 0 To m_tf
        Dim p As Double = CDbl(i) / CDbl(m_tf)
        Dim x As Integer = CInt(domain.X + (p * (domain.Width + 1)))

        ticks(i) = x
      Next
      Return ticks
    End Function
    ''' <summary>
    ''' The pointer's X is taken as a fraction of the rail width and mapped linearly onto Min..Max,
    ''' then clamped, so clicks beyond either end give exactly Min or Max.
    ''' </summary>
    Private Function ComputeValueAt(ByVal loc As Point) As Double
      Dim domain As Rectangle = ComputeRail()
      Dim dx As Double = CDbl(loc.X - domain.X) / CDbl(domain.Width)

      Dim v As Double = Min + dx * (Max - Min)
      v = Math.Max(v, Min)
      v = Math.Min(v, Max)
      Return v
    End Function

    ''' <summary>
    ''' While the text box is in view, only the background is cleared, so the rail and grip do not
    ''' show around the box. The focus rectangle also appears when the text box holds focus.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
      e.Graphics.Clear(BackColor)

      If txtInput.Right < 0 Then
        If Focused OrElse txtInput.Focused Then
          ControlPaint.DrawFocusRectangle(e.Graphics, ClientRectangle)
        End If

        OnDrawRail(e)
        OnDrawGrip(e)
      End If
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub
    Private Sub OnDrawRail(ByVal e As PaintEventArgs)
      If DrawRail = False Then Return

      Dim rail As Rectangle = ComputeRail()
      Dim pen_d As Pen = New Pen(GH_GraphicsUtil.ScaleColour(BackColor, 0.6))
      Dim pen_l As Pen = New Pen(GH_GraphicsUtil.ScaleColour(BackColor, 1.4))

      ' Light ticks go first, then the rail as a dark line above a light one, then a dark line one
      ' pixel left of each tick, giving a two-tone engraved look.
      Dim ticks() As Integer = ComputeTicks(rail)
      For i As Integer = 0 To ticks.Length - 1
        e.Graphics.DrawLine(pen_l, ticks(i), rail.Y - 3, ticks(i), rail.Y + 2)
      Next

      e.Graphics.DrawLine(pen_d, rail.X, rail.Y - 1, rail.Right, rail.Y - 1)
      e.Graphics.DrawLine(pen_l, rail.X, rail.Y + 0, rail.Right, rail.Y + 0)
      For i As Integer = 0 To ticks.Length - 1
        e.Graphics.DrawLine(pen_d, ticks(i) - 1, rail.Y - 3, ticks(i) - 1, rail.Y + 2)
      Next

      pen_d.Dispose()
      pen_l.Dispose()
    End Sub

    ''' <summary>
    ''' Grip rectangle from the most recent paint; MouseDown hit-tests against it, so it is only
    ''' meaningful after the control has painted once.
    ''' </summary>
    Private m_rGrip As New Rectangle()
    Private m_bDrag As Boolean = False
    Private m_dragStart As Point = Point.Empty
    Private m_dragValue As Double = Double.NaN

    Private Sub OnDrawGrip(ByVal e As System.Windows.Forms.PaintEventArgs)
      Dim brush_text As New SolidBrush(GripForeColor)

      Dim brush_shadow As New SolidBrush(Color.FromArgb(50, Color.Black))

      Dim pen_grip As Pen = Nothing
      Dim brush_grip As Brush = Nothing

      Dim pen_shadow As New Pen(brush_shadow)

      If (Enabled) Then
        pen_grip = New Pen(GripForeColor)
        brush_grip = New SolidBrush(GripBackColor)
      Else
        pen_grip = New Pen(GH_GraphicsUtil.ScaleColour(BackColor, 0.5))
        brush_grip = New SolidBrush(BackColor)
      End If

      Me.m_rGrip = Me.ComputeGrip()
      Dim rGrip As Rectangle = m_rGrip

      'Draw drop shadow
      Dim rDropShadow As Rectangle = m_rGrip
      rDropShadow.Offset(2, 2)
      e.Graphics.FillRectangle(brush_shadow, rDropShadow)

      'Draw button
      e.Graphics.FillRectangle(brush_grip, rGrip)
      e.Graphics.DrawRectangle(pen_shadow, rGrip.X, rGrip.Y, rGrip.Width - 1, rGrip.Height - 1)
      e.Graphics.DrawRectangle(pen_grip, rGrip)

      'Draw text
      Dim text As String = String.Format(DisplayFormat, Value.ToString(NumericFormat))
      Dim format As New StringFormat(StringFormatFlags.NoWrap)
      format.Alignment = StringAlignment.Center
      format.LineAlignment = StringAlignment.Center

      If (Enabled) Then
        rGrip.Y = rGrip.Y + 1
        e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        e.Graphics.DrawString(text, Font, brush_text, rGrip, format)
      Else
        Dim textc As Color = BackColor
        ControlPaint.DrawStringDisabled(e.Graphics, text, Font, textc, rGrip, format)
      End If

      brush_shadow.Dispose()
      brush_text.Dispose()
      brush_grip.Dispose()
      pen_grip.Dispose()
      pen_shadow.Dispose()
    End Sub

#Region " New Value Eventing "
    ''' <summary>
    ''' Raised on each drag move, on a mouse-down away from the grip, on a left mouse-up and after
    ''' accepted typed input; bIntermediate tells listeners whether a drag is still in progress.
    ''' </summary>
    Public Event ValueChanged(ByVal sender As GH_Slider_Obsolete, ByVal nValue As Double, ByVal bIntermediate As Boolean)
    Public Sub OnValueChanged()
      RaiseEvent ValueChanged(Me, Value, IsIntermediate)
    End Sub
    Public ReadOnly Property IsIntermediate() As Boolean
      Get
        If (m_bDrag = True) Then Return True
        Return False
      End Get
    End Property
#End Region

#Region " Slider Behaviour "
    Private Sub GH_Slider_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
      ' Raises GotFocus directly, which GH_Slider_GotFocus answers by moving focus into the text
      ' box.
      If Focused = False Then
        Dim evt_args As New EventArgs()
        InvokeGotFocus(Me, evt_args)
      End If

      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          m_bDrag = True

          ' The last painted grip, grown by 2 pixels each way, is the grab zone. Pressing inside
          ' it starts a drag without moving the value, and pressing elsewhere first jumps the
          ' value to the pointer.
          Dim rTest As Rectangle = m_rGrip
          rTest.Inflate(2, 2)

          If rTest.Contains(e.Location) = False Then
            Value = ComputeValueAt(e.Location)
            OnValueChanged()

            Refresh()
          End If

          m_dragStart = e.Location
          m_dragValue = Value
        Case Else
          m_bDrag = False
          m_dragStart = Point.Empty
          m_dragValue = Double.NaN
      End Select
    End Sub
    Private Sub GH_Slider_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          If (m_bDrag = True) Then
            Value = ComputeValueAt(e.Location)
            Refresh()
            OnValueChanged()
          End If
      End Select
    End Sub
    Private Sub GH_Slider_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          ' Drag state is cleared before the event is raised, so this final notification reports
          ' IsIntermediate as False.
          m_bDrag = False
          m_dragStart = Point.Empty
          m_dragValue = Double.NaN

          OnValueChanged()
      End Select
    End Sub
    Private Sub GH_Slider_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
      ' Keystrokes then land in the hidden text box, and its TextChanged handler opens text entry.
      txtInput.Focus()
    End Sub
    Private Sub GH_Slider_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
      If Enabled = False Then Return
      If m_inputmode = GH_SliderInputMode.OnDoubleClick OrElse m_inputmode = GH_SliderInputMode.All Then ShowTextInput()
    End Sub
#End Region

#Region " Text Input Handling "
    ''' <summary>
    ''' Typing into the hidden box is what opens it: the first typed character stays in the box,
    ''' which becomes visible in OnKeyDown or All mode. When the control is disabled, the text is
    ''' discarded and the box is hidden.
    ''' </summary>
    Private Sub txtInput_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtInput.TextChanged
      If Enabled = False Then
        txtInput.Clear()
        HideTextInput()
        Return
      End If

      If txtInput.Right <= 0 Then
        If m_inputmode = GH_SliderInputMode.OnKeyDown OrElse m_inputmode = GH_SliderInputMode.All Then
          ShowTextInput()
        End If
      End If
    End Sub
    Private Sub txtInput_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtInput.KeyDown
      Select Case e.KeyCode
        Case Keys.Return
          Dim dbl As Double
          ' Parsed input is clamped to the range, assigned and announced; text that fails to parse
          ' is dropped, and the box closes either way.
          If Grasshopper.Kernel.GH_Convert.ToDouble(txtInput.Text, dbl, Grasshopper.Kernel.GH_Conversion.Both) Then
            dbl = Math.Min(dbl, m_max)
            dbl = Math.Max(dbl, m_min)

            Value = dbl
            Refresh()
            OnValueChanged()
          End If

          HideTextInput()
        Case Keys.Escape, Keys.Cancel
          HideTextInput()
        Case Else
          'Do nothing...
      End Select
    End Sub
    Private Sub txtInput_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtInput.LostFocus
      HideTextInput()
    End Sub
    Private m_border_cache As BorderStyle
    Private Sub ShowTextInput()
      If txtInput.Right <= 0 Then
        ' Only a hidden box is shown, so the cached border is the control's own and not the
        ' FixedSingle set here.
        m_border_cache = BorderStyle
        BorderStyle = Windows.Forms.BorderStyle.FixedSingle
        txtInput.Left = 0
        txtInput.Top = 0
        txtInput.Width = 100
        ' Reuses the resize handler to stretch the box across the client width and centre it
        ' vertically.
        GH_Slider_SizeChanged(Me, New EventArgs())
      End If
    End Sub
    Private Sub HideTextInput()
      If txtInput.Right > 0 Then BorderStyle = m_border_cache
      txtInput.Clear()
      txtInput.Left = -100
      txtInput.Top = 0
      txtInput.Width = 0
      Invalidate()
    End Sub
    Private Sub GH_Slider_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
      Invalidate()
      If txtInput.Right > 0 Then
        txtInput.Left = ClientRectangle.Left
        txtInput.Width = ClientSize.Width
        txtInput.Top = ClientRectangle.Top + ClientSize.Height \ 2 - txtInput.Height \ 2
      End If
    End Sub
#End Region

  End Class
End Namespace
