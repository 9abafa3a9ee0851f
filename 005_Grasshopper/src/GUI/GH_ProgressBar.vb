' Draws a progress bar whose filled width follows a fraction, either set directly through Progress
' or computed by SetStep from a step count. The appearance properties repaint the control when
' they change. All drawing happens in OnPaintBackground. The labels are painted twice: faded
' across the whole control, then solid and clipped to the filled part, so text over the bar reads
' stronger than text beside it.
Namespace Grasshopper.GUI
Partial Public Class GH_ProgressBar

  ''' <summary>
  ''' Fraction of the bar to fill; painting multiplies it by the client width, so 0.5 on a 200 px
  ''' control fills 100 px.
  ''' </summary>
  Private m_progress As Double = 0.0
  ''' <summary>
  ''' Step total used as the denominator in SetStep and shown as the second number in the "N of M"
  ''' label.
  ''' </summary>
  Private m_steps As Integer = 1
  Private m_step As Integer = 0
  Private m_bIncludePercentage As Boolean = False
  Private m_bIncludeSteps As Boolean = False

#Region " Appearance "
  ''' <summary>
  ''' Backed by the control's own Text, which is what the paint code draws as the left-aligned
  ''' label.
  ''' </summary>
  Public Property Message() As String
    Get
      Return Text
    End Get
    Set(ByVal value As String)
      Text = value
      Invalidate()
    End Set
  End Property
  Public Property Progress() As Double
    Get
      Return m_progress
    End Get
    Set(ByVal value As Double)
      m_progress = value
      Invalidate()
    End Set
  End Property
  Public ReadOnly Property CurrentStep() As Integer
    Get
      Return m_step
    End Get
  End Property
  Public Property DrawPercentage() As Boolean
    Get
      Return m_bIncludePercentage
    End Get
    Set(ByVal value As Boolean)
      m_bIncludePercentage = value
      Invalidate()
    End Set
  End Property
  Public Property DrawSteps() As Boolean
    Get
      Return m_bIncludeSteps
    End Get
    Set(ByVal value As Boolean)
      m_bIncludeSteps = value
      Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Sets only the denominator; Progress is not recomputed until the next SetStep call.
  ''' </summary>
  Public Sub SetMaxSteps(ByVal S As Integer)
    m_steps = S
  End Sub
  ''' <summary>
  ''' Derives Progress from the counts, e.g. step 3 of 4 gives 0.75; a step total of zero or less
  ''' yields 0 instead of dividing. It does not call Invalidate itself; the two-argument overload
  ''' repaints through the Message setter.
  ''' </summary>
  Public Sub SetStep(ByVal N As Integer)
    m_step = N
    If m_steps <= 0 Then
      m_progress = 0.0
    Else
      m_progress = CDbl(m_step) / CDbl(m_steps)
    End If
  End Sub
  Public Sub SetStep(ByVal N As Integer, ByVal sText As String)
    SetStep(N)
    Message = sText
  End Sub

#End Region

  ''' <summary>
  ''' Left empty because all drawing is done in OnPaintBackground.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
  End Sub
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(BackColor)
    e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText

    Dim bnd As Rectangle = ClientRectangle
    ' The text area is inset 5 px on the left and right so labels do not touch the edges.
    Dim bndText As New Rectangle(bnd.X + 5, bnd.Y, bnd.Width - 10, bnd.Height)
    ' Bar width is the client width times the fraction, rounded, e.g. 200 px at 0.75 gives 150 px.
    Dim bndProgress As New Rectangle(bnd.X, bnd.Y, Convert.ToInt32(bnd.Width * m_progress), bnd.Height)
    ' The glossy highlight covers the top half of the bar; integer division makes a 21 px bar give
    ' a 10 px highlight.
    Dim bndGlossy As New Rectangle(bndProgress.X, bndProgress.Y, bndProgress.Width, bndProgress.Height \ 2)
    ' The shadow starts at the bar's right edge and extends past the control's right and bottom
    ' bounds.
    Dim bndShadow As New Rectangle(bndProgress.Right, bndProgress.Y, bnd.Width + 50, bndProgress.Height + 50)

    ' First text pass, in a semi-transparent fore colour across the whole control, is what shows
    ' over the unfilled part.
    Dim brush As SolidBrush = New SolidBrush(Color.FromArgb(150, ForeColor))

    If Not String.IsNullOrEmpty(Text) Then e.Graphics.DrawString(Text, Font, brush, bndText, GH_TextRenderingConstants.NearCenter)
    If DrawPercentage Then e.Graphics.DrawString(String.Format("{0:0}%", m_progress * 100.0), Font, brush, bndText, GH_TextRenderingConstants.FarCenter)
    If DrawSteps Then e.Graphics.DrawString(String.Format("{0} of {1}", m_step, m_steps), Font, brush, bndText, GH_TextRenderingConstants.FarCenter)
    brush.Dispose()
    brush = Nothing

    GH_GraphicsUtil.ShadowRectangle(e.Graphics, bndShadow, 10, 50)

    ' All bar drawing is skipped when the width rounds to zero, e.g. progress 0.002 on 200 px
    ' gives 0.4, which rounds to 0.
    If bndProgress.Width > 0 Then
      Dim lgbr As New Drawing2D.LinearGradientBrush(bndProgress, Color.FromArgb(115, 190, 15), Color.FromArgb(190, 240, 105), Drawing2D.LinearGradientMode.Horizontal)
      Dim lgbrGlossy As New Drawing2D.LinearGradientBrush(bndGlossy, Color.FromArgb(200, Color.White), Color.FromArgb(100, Color.White), Drawing2D.LinearGradientMode.Vertical)

      lgbr.WrapMode = Drawing2D.WrapMode.TileFlipXY
      lgbrGlossy.WrapMode = Drawing2D.WrapMode.TileFlipXY
      e.Graphics.FillRectangle(lgbr, bndProgress)
      e.Graphics.FillRectangle(lgbrGlossy, bndGlossy)
      lgbr.Dispose()
      lgbrGlossy.Dispose()

      Dim lgbrEdge As New Drawing2D.LinearGradientBrush(bnd, Color.White, Color.FromArgb(150, Color.White), Drawing2D.LinearGradientMode.Vertical)
      lgbrEdge.WrapMode = Drawing2D.WrapMode.TileFlipXY
      Dim penEdge As New Pen(lgbrEdge)
      ' Draws a one-pixel highlight on the bar's last column, using a gradient that spans the full
      ' client height.
      e.Graphics.DrawLine(penEdge, bndProgress.Right - 1, bndProgress.Y, bndProgress.Right - 1, bndProgress.Bottom)
      lgbrEdge.Dispose()
      penEdge.Dispose()

      brush = New SolidBrush(ForeColor)
      ' Second text pass, in full fore colour, is clipped to the bar so only the label parts over
      ' the filled area look solid; ResetClip then restores the whole area.
      e.Graphics.SetClip(bndProgress)
      If Not String.IsNullOrEmpty(Text) Then e.Graphics.DrawString(Text, Font, brush, bndText, GH_TextRenderingConstants.NearCenter)
      If DrawPercentage Then e.Graphics.DrawString(String.Format("{0:0}%", m_progress * 100.0), Font, brush, bndText, GH_TextRenderingConstants.FarCenter)
      If DrawSteps Then e.Graphics.DrawString(String.Format("{0} of {1}", m_step, m_steps), Font, brush, bndText, GH_TextRenderingConstants.FarCenter)
      e.Graphics.ResetClip()
      brush.Dispose()
    End If
  End Sub
End Class
End Namespace
