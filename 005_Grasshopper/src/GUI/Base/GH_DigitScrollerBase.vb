Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Base
  ''' <summary>
  ''' A row of digits that the user changes by dragging a digit up or down. It draws itself into
  ''' Bounds and takes mouse input in the same coordinates, so controls and canvas objects can
  ''' both host it.
  ''' </summary>
  Public Class GH_DigitScrollerBase
    Inherits GH_TextBoxInputBase

    ''' <summary>Vertical mouse travel (in pixels) per digit step.</summary>
    Private Const StepPixels As Integer = 12

    ''' <summary>
    ''' Seven digits with the radix at index 4, so DecimalPlaces starts at 7 - 4 = 3.
    ''' </summary>
    Private m_number As New GH_DigitNumber(7, 4)
    Private m_amplify As Boolean = True
    Private m_allowText As Boolean = True
    Private m_allowRadixDrag As Boolean = True
    Private m_prefix As String = String.Empty
    Private m_suffix As String = String.Empty
    Private m_align As GH_DigitAlign = GH_DigitAlign.Right

    Private m_textColour As Color = SystemColors.ControlText
    Private m_topColour As Color = SystemColors.Window
    Private m_bottomColour As Color = SystemColors.Window
    Private m_shadowColour As Color = Color.FromArgb(50, Color.Black)
    ''' <summary>
    ''' Render reads only the Top and Bottom sides of this padding, as the heights of the shadows
    ''' along the top and bottom edges.
    ''' </summary>
    Private m_shadowSize As New Padding(0, 6, 0, 4)
    Private m_drawBackground As Boolean = True
    Private m_drawBorder As Boolean = True
    Private m_drawShadows As Boolean = False

    ' Drag state: -1 = none, otherwise the digit index being dragged.
    Private m_dragIndex As Integer = -1
    ''' <summary>
    ''' True while the decimal point is being dragged; at most one of this and m_dragIndex is
    ''' active, because MouseDown clears both before it picks one.
    ''' </summary>
    Private m_dragRadix As Boolean
    Private m_dragStart As PointF
    ''' <summary>
    ''' Whole digit steps already handed to the number during the current drag, so each move passes
    ''' on only the travel not yet applied.
    ''' </summary>
    Private m_dragApplied As Decimal

    Public Event ValueChanged(ByVal sender As Object, ByVal e As GH_DigitScrollerEventArgs)
    ''' <summary>
    ''' Raised when a change alters what is drawn. The colour and draw-flag setters do not raise it,
    ''' so a host must repaint itself after changing those.
    ''' </summary>
    Public Event Invalidated(ByVal sender As Object, ByVal e As EventArgs)

#Region "Properties"
    Public Property MinimumValue As Decimal
      Get
        Return m_number.Minimum
      End Get
      Set(ByVal value As Decimal)
        ' LimitValue runs after every change to the bounds, value or digit layout, so these
        ' setters and ResizeNumber all take the same path.
        m_number.Minimum = value
        m_number.LimitValue()
        OnInvalidated()
      End Set
    End Property
    Public Property MaximumValue As Decimal
      Get
        Return m_number.Maximum
      End Get
      Set(ByVal value As Decimal)
        m_number.Maximum = value
        m_number.LimitValue()
        OnInvalidated()
      End Set
    End Property
    Public Property Value As Decimal
      Get
        Return m_number.Value
      End Get
      Set(ByVal value As Decimal)
        m_number.Value = value
        m_number.LimitValue()
        OnInvalidated()
      End Set
    End Property
    ''' <summary>The smallest step the digits can show.</summary>
    Public ReadOnly Property Epsilon As Decimal
      Get
        Return m_number.Epsilon
      End Get
    End Property
    ''' <summary>Total number of digits.</summary>
    Public Property Digits As Integer
      Get
        Return m_number.DigitCount
      End Get
      Set(ByVal value As Integer)
        ' Values below one are lifted to one digit, and an unchanged count returns early without
        ' raising Invalidated.
        value = Math.Max(1, value)
        If value = m_number.DigitCount Then Return
        ' Keeps the count of decimal places. For example, 7 digits with radix 3 have 4 places, and
        ' setting Digits to 9 gives radix 9 - 4 = 5.
        Dim places As Integer = DecimalPlaces
        ResizeNumber(value, If(places <= 0, -1, value - places))
      End Set
    End Property
    ''' <summary>Index of the first fractional digit, or -1 for whole numbers.</summary>
    Public Property Radix As Integer
      Get
        Return m_number.Radix
      End Get
      Set(ByVal value As Integer)
        ' Reads the value before the radix moves and writes it back afterwards, so the number
        ' keeps the value from before the change, then clamped.
        Dim val As Decimal = m_number.Value
        m_number.Radix = value
        m_number.Value = val
        m_number.LimitValue()
        OnInvalidated()
      End Set
    End Property
    Public Property DecimalPlaces As Integer
      Get
        If m_number.Radix < 0 Then Return 0
        Return m_number.DigitCount - m_number.Radix
      End Get
      Set(ByVal value As Integer)
        ' Zero or fewer places gives a whole number with radix -1. Otherwise the radix is counted
        ' back from the end, so 7 digits with 2 places gives radix 5.
        If value <= 0 Then
          Radix = -1
        ElseIf value >= m_number.DigitCount Then
          ' Too many places for the current digits means the number grows. Asking for 7 places on
          ' 7 digits gives 8 digits with radix 1, leaving one digit in front of the point.
          ResizeNumber(value + 1, 1)
        Else
          Radix = m_number.DigitCount - value
        End If
      End Set
    End Property
    ''' <summary>Larger drags move the digit faster when set.</summary>
    Public Property AmplifyMotion As Boolean
      Get
        Return m_amplify
      End Get
      Set(ByVal value As Boolean)
        m_amplify = value
      End Set
    End Property
    Public Property AllowTextInput As Boolean
      Get
        Return m_allowText
      End Get
      Set(ByVal value As Boolean)
        m_allowText = value
      End Set
    End Property
    ''' <summary>Lets the user drag the decimal point sideways.</summary>
    Public Property AllowRadixDrag As Boolean
      Get
        Return m_allowRadixDrag
      End Get
      Set(ByVal value As Boolean)
        m_allowRadixDrag = value
      End Set
    End Property
    Public Property Prefix As String
      Get
        Return m_prefix
      End Get
      Set(ByVal value As String)
        ' Nothing is stored as an empty string, so Layout and Render can test Length without a
        ' null check.
        m_prefix = If(value, String.Empty)
        OnInvalidated()
      End Set
    End Property
    Public Property Suffix As String
      Get
        Return m_suffix
      End Get
      Set(ByVal value As String)
        m_suffix = If(value, String.Empty)
        OnInvalidated()
      End Set
    End Property
    Public Property DigitAlign As GH_DigitAlign
      Get
        Return m_align
      End Get
      Set(ByVal value As GH_DigitAlign)
        m_align = value
        OnInvalidated()
      End Set
    End Property

    Public Property TextColour As Color
      Get
        Return m_textColour
      End Get
      Set(ByVal value As Color)
        m_textColour = value
      End Set
    End Property
    Public Property TopColour As Color
      Get
        Return m_topColour
      End Get
      Set(ByVal value As Color)
        m_topColour = value
      End Set
    End Property
    Public Property BottomColour As Color
      Get
        Return m_bottomColour
      End Get
      Set(ByVal value As Color)
        m_bottomColour = value
      End Set
    End Property
    Public Property ShadowColour As Color
      Get
        Return m_shadowColour
      End Get
      Set(ByVal value As Color)
        m_shadowColour = value
      End Set
    End Property
    Public Property ShadowSize As Padding
      Get
        Return m_shadowSize
      End Get
      Set(ByVal value As Padding)
        m_shadowSize = value
      End Set
    End Property
    Public Property DrawBackground As Boolean
      Get
        Return m_drawBackground
      End Get
      Set(ByVal value As Boolean)
        m_drawBackground = value
      End Set
    End Property
    Public Property DrawBorder As Boolean
      Get
        Return m_drawBorder
      End Get
      Set(ByVal value As Boolean)
        m_drawBorder = value
      End Set
    End Property
    Public Property DrawShadows As Boolean
      Get
        Return m_drawShadows
      End Get
      Set(ByVal value As Boolean)
        m_drawShadows = value
      End Set
    End Property
    ''' <summary>When set, the background takes the colour of this gradient at the current value.</summary>
    Public Property BackgroundGradient As Global.Grasshopper.GUI.Gradient.GH_Gradient
#End Region

    ''' <summary>
    ''' Builds a new number instead of reshaping the current one. The bounds are copied before the
    ''' value so that LimitValue clamps the value against them.
    ''' </summary>
    Private Sub ResizeNumber(ByVal count As Integer, ByVal radix As Integer)
      Dim val As Decimal = m_number.Value
      Dim number As New GH_DigitNumber(count, radix)
      number.Minimum = m_number.Minimum
      number.Maximum = m_number.Maximum
      number.Value = val
      number.LimitValue()
      m_number = number
      OnInvalidated()
    End Sub

    ''' <summary>
    ''' Intermediate is True for each step during a drag and False once an edit ends, at mouse up or
    ''' after accepted text.
    ''' </summary>
    Public Sub OnValueChanged(ByVal intermediate As Boolean)
      RaiseEvent ValueChanged(Me, New GH_DigitScrollerEventArgs(Me, m_number.Value, intermediate))
    End Sub
    Private Sub OnInvalidated()
      RaiseEvent Invalidated(Me, EventArgs.Empty)
    End Sub

#Region "Layout"
    ''' <summary>
    ''' Cell rectangles of all digits (index order) and of the decimal point (last, empty when there
    ''' is none), plus the prefix and suffix text boxes.
    ''' </summary>
    Private Sub Layout(ByRef cells As RectangleF(), ByRef point As RectangleF, ByRef prefix As RectangleF, ByRef suffix As RectangleF)
      Dim box As RectangleF = Bounds
      Dim digitSize As SizeF = GH_FontServer.MeasureString("0", Font)
      ' The decimal point gets half a digit's width, but never less than 2 pixels. An 8-pixel
      ' digit gives a 4-pixel point.
      Dim pointWidth As Single = Math.Max(2.0F, 0.5F * digitSize.Width)
      Dim prefixWidth As Single = If(m_prefix.Length = 0, 0, GH_FontServer.MeasureString(m_prefix, Font).Width)
      Dim suffixWidth As Single = If(m_suffix.Length = 0, 0, GH_FontServer.MeasureString(m_suffix, Font).Width)
      ' With 8-pixel digits, 7 digits and a radix, this is 7 * 8 + 4 = 60 pixels.
      Dim digitsWidth As Single = m_number.DigitCount * digitSize.Width + If(m_number.Radix < 0, 0, pointWidth)

      Dim x0 As Single
      ' Justify falls to the Else branch, so its digits sit as with Right; only its prefix
      ' placement differs below.
      Select Case m_align
        Case GH_DigitAlign.Left
          x0 = box.Left + 2 + prefixWidth
        Case GH_DigitAlign.Right
          x0 = box.Right - 2 - suffixWidth - digitsWidth
        Case Else
          x0 = box.Right - 2 - suffixWidth - digitsWidth
      End Select
      Dim y0 As Single = box.Top + 0.5F * (box.Height - digitSize.Height)

      ' Justify pins the prefix to the left edge of the box. The other modes put it directly
      ' before the first digit.
      If m_align = GH_DigitAlign.Justify Then
        prefix = New RectangleF(box.Left + 2, y0, prefixWidth, digitSize.Height)
      Else
        prefix = New RectangleF(x0 - prefixWidth, y0, prefixWidth, digitSize.Height)
      End If

      ReDim cells(m_number.DigitCount - 1)
      point = RectangleF.Empty
      Dim x As Single = x0
      For i As Integer = 0 To m_number.DigitCount - 1
        ' The point cell goes just before the digit whose index equals Radix. With radix 4, digits
        ' 0 to 3 come first, then the point, then digits 4 to 6.
        If i = m_number.Radix Then
          point = New RectangleF(x, y0, pointWidth, digitSize.Height)
          x += pointWidth
        End If
        cells(i) = New RectangleF(x, y0, digitSize.Width, digitSize.Height)
        x += digitSize.Width
      Next
      ' The suffix starts where the last digit ends, so it follows the digits in every alignment
      ' mode.
      suffix = New RectangleF(x, y0, suffixWidth, digitSize.Height)
    End Sub
#End Region

#Region "Display"
    Public Sub Render(ByVal G As Graphics)
      Dim box As Rectangle = Bounds
      ' An empty or negative box draws nothing and skips the layout entirely.
      If box.Width <= 0 OrElse box.Height <= 0 Then Return

      If m_drawBackground Then
        ' With a gradient set, top and bottom take the same colour, taken from the gradient at the
        ' current value, so the fill is flat.
        Dim top As Color = If(BackgroundGradient Is Nothing, m_topColour, BackgroundGradient.ColourAt(Convert.ToDouble(Value)))
        Dim bottom As Color = If(BackgroundGradient Is Nothing, m_bottomColour, top)
        Using brush As New LinearGradientBrush(box, top, bottom, LinearGradientMode.Vertical)
          ' Tiling with flips keeps the colour at the rectangle's edges from picking up the
          ' opposite end of the gradient.
          brush.WrapMode = WrapMode.TileFlipXY
          G.FillRectangle(brush, box)
        End Using
      End If
      If m_drawShadows Then
        If m_shadowSize.Top > 0 Then GH_GraphicsUtil.ShadowHorizontal(G, box.Left, box.Right, box.Top, m_shadowSize.Top, True, m_shadowColour)
        If m_shadowSize.Bottom > 0 Then GH_GraphicsUtil.ShadowHorizontal(G, box.Left, box.Right, box.Bottom, m_shadowSize.Bottom, False, m_shadowColour)
      End If

      Dim cells As RectangleF() = Nothing
      Dim point, prefix, suffix As RectangleF
      Layout(cells, point, prefix, suffix)

      Dim clip As Region = G.Clip
      G.SetClip(box, CombineMode.Intersect)
      Using text As New SolidBrush(m_textColour), faded As New SolidBrush(Color.FromArgb(80, m_textColour))
        If m_prefix.Length > 0 Then G.DrawString(m_prefix, Font, text, prefix.Location)
        If m_suffix.Length > 0 Then G.DrawString(m_suffix, Font, text, suffix.Location)
        If Not point.IsEmpty Then G.DrawString(".", Font, text, point.X - 0.25F * point.Width, point.Y)

        ' While dragging, digits that differ between the value and its preview slide by the
        ' fraction of the step travelled.
        Dim shift As Single = Convert.ToSingle(m_number.Offset) * cells(0).Height
        For i As Integer = 0 To cells.Length - 1
          Dim primary As Integer = m_number.PrimaryDigits(i)
          Dim secondary As Integer = m_number.SecondaryDigits(i)
          ' Digits for which the number's indexer is False are drawn with the faded brush, which
          ' has an alpha of 80.
          Dim brush As Brush = If(m_number(i), text, faded)
          If primary = secondary OrElse shift = 0 Then
            G.DrawString(primary.ToString(), Font, brush, cells(i).Location)
          Else
            ' The primary digit moves by shift. The secondary digit sits one cell further, against
            ' the direction of motion, so it slides into place as the primary slides out. With a
            ' shift of 4 and 16-pixel cells, the secondary is drawn 12 pixels above the cell.
            Dim dir As Single = If(shift > 0, 1.0F, -1.0F)
            G.DrawString(primary.ToString(), Font, brush, cells(i).X, cells(i).Y + shift)
            G.DrawString(secondary.ToString(), Font, brush, cells(i).X, cells(i).Y + shift - dir * cells(i).Height)
          End If
        Next
        If Not m_number.PrimaryPositive Then
          ' The minus sign is drawn left of the first digit cell, 0.6 of a cell width to its left.
          G.DrawString("-", Font, text, cells(0).X - 0.6F * cells(0).Width, cells(0).Y)
        End If
      End Using
      G.Clip = clip

      If m_drawBorder Then
        Using pen As New Pen(m_textColour)
          ' Width and height are reduced by one because a pen rectangle also covers its right and
          ' bottom edge pixels.
          G.DrawRectangle(pen, box.X, box.Y, box.Width - 1, box.Height - 1)
        End Using
      End If
    End Sub
#End Region

#Region "Mouse"
    Public Function MouseDown(ByVal e As MouseEventArgs, ByVal pt As PointF) As Boolean
      ' Drag state is cleared first, so a press that hits nothing leaves no drag behind.
      m_dragIndex = -1
      m_dragRadix = False
      If e.Button <> MouseButtons.Left Then Return False
      If Not RectangleF.op_Implicit(Bounds).Contains(pt) Then Return False

      Dim cells As RectangleF() = Nothing
      Dim point, prefix, suffix As RectangleF
      Layout(cells, point, prefix, suffix)

      ' The point is checked before the digits, and its hit zone is 1 pixel wider on each side.
      ' Only X is tested, since the Bounds check above has already confirmed Y.
      If m_allowRadixDrag AndAlso Not point.IsEmpty AndAlso pt.X >= point.Left - 1 AndAlso pt.X <= point.Right + 1 Then
        m_dragRadix = True
        m_dragStart = pt
        Return True
      End If
      For i As Integer = 0 To cells.Length - 1
        If pt.X >= cells(i).Left AndAlso pt.X < cells(i).Right Then
          m_dragIndex = i
          m_dragStart = pt
          m_dragApplied = 0
          Return True
        End If
      Next
      Return False
    End Function
    Public Function MouseMove(ByVal e As MouseEventArgs, ByVal pt As PointF) As Boolean
      If e.Button <> MouseButtons.Left Then Return False

      If m_dragRadix Then
        Dim cells As RectangleF() = Nothing
        Dim point, prefix, suffix As RectangleF
        Layout(cells, point, prefix, suffix)
        ' The new radix defaults to the last index. The loop starts at 1, so the point can never
        ' go in front of the first digit.
        Dim radix As Integer = cells.Length - 1
        ' The first cell whose midpoint lies right of the cursor becomes the radix. A cursor
        ' between the midpoints of cells 2 and 3 gives radix 3.
        For i As Integer = 1 To cells.Length - 1
          If pt.X < cells(i).Left + 0.5F * cells(i).Width Then
            radix = i
            Exit For
          End If
        Next
        If radix = m_number.Radix Then Return False
        ' This goes through the Radix property, so the value is kept and limited while the point
        ' moves.
        Radix = radix
        OnValueChanged(True)
        Return True
      End If

      If m_dragIndex < 0 Then Return False
      ' Upward motion is positive, at 12 pixels per step. A 30-pixel move up gives a travel of
      ' 2.5.
      Dim travel As Decimal = Convert.ToDecimal(m_dragStart.Y - pt.Y) / StepPixels
      ' Travel beyond 3 steps counts double. A 48-pixel move gives 4 steps, which becomes 3 + 1 *
      ' 2 = 5.
      If m_amplify AndAlso Math.Abs(travel) > 3D Then travel = Math.Sign(travel) * (3D + (Math.Abs(travel) - 3D) * 2D)

      Dim before As Decimal = m_number.Value
      ' Only the travel not yet applied is passed on. At a travel of 2.4 with nothing applied, the
      ' delta is 2.4 and 2 is recorded as applied; at a travel of 2.7, the delta is 0.7.
      Dim delta As Decimal = travel - m_dragApplied
      m_number.AssignOffset(m_dragIndex, delta)
      ' Only whole steps are recorded, truncated toward zero, so the fractional remainder is
      ' passed again on the next move.
      m_dragApplied += If(delta > 0, Math.Floor(delta), Math.Ceiling(delta))
      OnInvalidated()
      ' Listeners hear about a change only when the value moved. The redraw above happens on every
      ' move, so the slide animation still updates.
      If m_number.Value <> before Then OnValueChanged(True)
      Return True
    End Function
    Public Function MouseUp(ByVal e As MouseEventArgs, ByVal pt As PointF) As Boolean
      If m_dragRadix Then
        m_dragRadix = False
        OnValueChanged(False)
        Return True
      End If
      If m_dragIndex < 0 Then Return False
      m_dragIndex = -1
      ' The number is rounded at the end of a digit drag. The final non-intermediate event is
      ' raised even when the value did not change.
      m_number.Round()
      OnInvalidated()
      OnValueChanged(False)
      Return True
    End Function
#End Region

#Region "Text input"
    ''' <summary>
    ''' Shows a text box over the digits, if text input is allowed.
    ''' </summary>
    Public Overloads Sub ShowTextInputBox(ByVal owner As Control)
      If Not m_allowText Then Return
      ' The text box opens with the current value as its text.
      ShowTextInputBox(owner, m_number.Value.ToString(), True)
    End Sub
    Protected Overrides Sub HandleTextInputAccepted(ByVal text As String)
      Dim val As Double
      If Not GH_Convert.ToDouble(text, val, GH_Conversion.Secondary) Then Return
      ' The parsed double is clamped to the Decimal range before conversion, because
      ' Convert.ToDecimal throws on larger values. The Value setter then clamps it to the
      ' scroller's own bounds.
      Value = Convert.ToDecimal(Math.Max(Math.Min(val, Decimal.MaxValue), Decimal.MinValue))
      OnValueChanged(False)
    End Sub
#End Region
  End Class
End Namespace
