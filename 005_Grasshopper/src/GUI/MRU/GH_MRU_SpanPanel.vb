' Groups the recent-file labels that fall inside one time span and paints the span's tag, rotated,
' in the left padding strip. The owner sets the start, end and tag, adds label controls, then
' calls ContentResize so the panel is tall enough for both its labels and the vertical tag.
' OnPaintBackground draws the background first and the tag strip on top.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI.MRU
Public Class GH_MRU_SpanPanel

  Protected m_span_0 As Date
  Protected m_span_1 As Date
  Protected m_span_tag As String

  <System.Diagnostics.DebuggerNonUserCode()> _
  Public Sub New()
    MyBase.New()
    Me.InitializeComponent()

  End Sub

  Public Property SpanStart() As Date
    Get
      Return m_span_0
    End Get
    Set(ByVal value As Date)
      m_span_0 = value
    End Set
  End Property

  Public Property SpanEnd() As Date
    Get
      Return m_span_1
    End Get
    Set(ByVal value As Date)
      m_span_1 = value
    End Set
  End Property

  Public Property SpanTag() As String
    Get
      Return m_span_tag
    End Get
    Set(ByVal value As String)
      m_span_tag = value
    End Set
  End Property

  ''' <summary>
  ''' Both ends are inclusive, so a date exactly on a boundary matches two adjacent spans; a caller
  ''' testing panels in order takes the first.
  ''' </summary>
  Public Function ContainsDate(ByVal iDate As Date) As Boolean
    If (iDate < m_span_0) OrElse (iDate > m_span_1) Then
      Return False
    End If

    Return True
  End Function

  Protected Sub RenderBackGround(ByVal g As Graphics)
    Dim r0 As New Rectangle(-1, -1, Me.Width + 2, Me.Height + 2)
    ' An empty span is hatched, and a horizontal gradient from the opaque back colour to fully
    ' transparent is laid over it, so the hatching shows more strongly toward the right.
    If (Me.Controls.Count = 0) Then
      'Do a dithered render
      Dim hb As New HatchBrush(HatchStyle.DarkUpwardDiagonal, GH_GraphicsUtil.Colour_Offset(Me.BackColor, -15), Me.BackColor)
      Dim vb As New LinearGradientBrush(r0, Me.BackColor, Color.FromArgb(0, Me.BackColor), LinearGradientMode.Horizontal)

      g.FillRectangle(hb, r0)
      g.FillRectangle(vb, r0)

      hb.Dispose()
      vb.Dispose()
    Else
      Dim bb As New SolidBrush(Me.BackColor)

      g.FillRectangle(bb, r0)

      bb.Dispose()
    End If

  End Sub

  Protected Sub RenderSpanTag(ByVal G As Graphics)
    Dim rec As New Rectangle(-1, -1, Me.Padding.Left, Me.Height + 1)

    Dim bb As New SolidBrush(Me.Parent.BackColor)
    G.FillRectangle(bb, rec)
    bb.Dispose()

    If Not String.IsNullOrEmpty(m_span_tag) Then

      Dim r As New Rectangle(0, 0, Me.Height, Me.Padding.Left)
      Dim p0 As New Point(0, Me.Height)
      Dim p1 As New Point(Me.Padding.Left, Me.Height)
      Dim p2 As New Point(0, 0)

      ' The matrix maps r's top-left to the strip's bottom-left, its top-right to the top-left,
      ' and its bottom-left to the bottom of the strip's right edge, so text laid along r's width
      ' reads upward.
      Dim m As New Drawing2D.Matrix(r, New Point() {p0, p2, p1})
      G.Transform = m

      Dim sf As New StringFormat()
      sf.Alignment = StringAlignment.Center
      sf.LineAlignment = StringAlignment.Center
      sf.Trimming = StringTrimming.EllipsisCharacter


      bb = New SolidBrush(Color.FromArgb(100, Me.ForeColor))
      G.TextRenderingHint = GH_TextRenderingConstants.GH_AntiAlias
      G.DrawString(m_span_tag, Me.Font, bb, r, sf)
      G.ResetTransform()
      bb.Dispose()
      m.Dispose()
      sf.Dispose()

    End If

    Dim shadow_brush As New LinearGradientBrush(rec, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(80, 0, 0, 0), LinearGradientMode.Horizontal)
    Dim bl As New Blend
    ' The factors stay at zero for the first half, reach 0.2 at three quarters and 1 at the edge,
    ' so the shadow (alpha up to 80) hugs the strip's right side.
    bl.Factors = New Single() {0.0F, 0.0F, 0.0F, 0.2F, 1.0F}
    bl.Positions = New Single() {0.0F, 0.25F, 0.5F, 0.75F, 1.0F}
    shadow_brush.Blend = bl

    G.FillRectangle(shadow_brush, rec)
    shadow_brush.Dispose()

  End Sub

  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    RenderBackGround(e.Graphics)
    RenderSpanTag(e.Graphics)

    e.Graphics.DrawString(m_span_1.ToString("MMMM/dd/yyyy HH:mm:ss"), Me.Font, Brushes.Red, 30, 10)
    e.Graphics.DrawString(m_span_0.ToString("MMMM/dd/yyyy HH:mm:ss"), Me.Font, Brushes.Red, 30, 30)
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

  End Sub

  ''' <summary>
  ''' Because the tag is drawn rotated, its measured width becomes the height it needs: a tag 52
  ''' pixels wide requires 62, against a floor of 10. The loop casts every child to GH_MRU_Label, so
  ''' the panel must hold only labels, and each label's layout is solved before its height is added.
  ''' </summary>
  Public Sub ContentResize()
    Dim text_height As Integer = 10

    Dim bnd As SizeF
    Using cg As Graphics = Me.CreateGraphics()
      bnd = cg.MeasureString(m_span_tag, Me.Font)
    End Using
    text_height = Convert.ToInt32(Math.Max(text_height, bnd.Width + 10))

    Dim label_height As Integer = 0
    For Each ctrl As GH_MRU_Label In Me.Controls
      ctrl.SolveLayout()
      label_height += ctrl.Height
    Next

    Me.Height = Math.Max(text_height, label_height) + Me.Padding.Vertical
  End Sub

End Class
End Namespace
