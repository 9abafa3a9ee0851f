' A user control that draws a horizontal progress bar. The filled width is the progress fraction
' of the client width, the message sits on the left, and an optional percentage or "N of M" step
' count sits on the right. Callers either set Progress directly or call SetMaxSteps and then
' SetStep, which derives progress from the two counts. All drawing happens in OnPaintBackground.
' The text is drawn once in the fore colour across the whole control, then again in the
' highlight-text colour clipped to the filled part, so the text changes colour where the bar
' covers it.
Namespace Grasshopper.GUI
Public Class EH_ProgressBar
    Inherits UserControl


    ''' <summary>
    ''' Fraction of the width to fill. SetStep keeps it at step divided by steps, but the Progress
    ''' setter stores whatever value it is given.
    ''' </summary>
    Protected m_progress As Double = 0.0
    ''' <summary>
    ''' Starts at 1 so that SetStep can divide before SetMaxSteps has been called.
    ''' </summary>
    Protected m_steps As Int32 = 1
    Protected m_step As Int32 = 0
    Protected m_bIncludePercentage As Boolean = False
    Protected m_bIncludeSteps As Boolean = False

    Public Property [Message]() As String
        Get
            Return Me.Text
        End Get

        Set(ByVal value As String)
            Me.Text = value
        End Set

    End Property

    Public Property [Progress]() As Double
        Get
            Return Me.m_progress
        End Get
        Set(ByVal value As Double)
            Me.m_progress = value
        End Set
    End Property

    Public ReadOnly Property [CurrentStep]() As Int32
        Get
            Return Me.m_step
        End Get
    End Property

    Public Property [DrawPercentage]() As Boolean
        Get
            Return Me.m_bIncludePercentage
        End Get
        Set(ByVal value As Boolean)
            Me.m_bIncludePercentage = value
        End Set
    End Property

    Public Property [DrawSteps]() As Boolean
        Get
            Return Me.m_bIncludeSteps
        End Get
        Set(ByVal value As Boolean)
            Me.m_bIncludeSteps = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the count. Progress is not recomputed until the next SetStep call.
    ''' </summary>
    Public Sub SetMaxSteps(ByVal S As Int32)
        Me.m_steps = S
    End Sub

    ''' <summary>
    ''' Derives progress from the step count; with 10 steps, N = 3 gives 0.3. A step count of zero
    ''' or less forces progress to 0 instead of dividing by it.
    ''' </summary>
    Public Sub SetStep(ByVal N As Int32)
        Me.m_step = N
        If Me.m_steps <= 0 Then
            Me.m_progress = 0.0
        Else
            Me.m_progress = CType(Me.m_step, Double) / CType(Me.m_steps, Double)
        End If
    End Sub

    ''' <summary>
    ''' Same as SetStep(N), but also replaces the displayed message.
    ''' </summary>
    Public Sub SetStep(ByVal N As Int32, ByVal sText As String)
        Me.SetStep(N)
        Me.Message = sText
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        e.Graphics.Clear(BackColor)
        e.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType

        Dim RC As Rectangle = ClientRectangle
        Dim RT As Rectangle = RC
        ' Text is inset 5 pixels on each side, so it never touches the edges of the bar.
        RT.Inflate(-5, 0)

        Dim RF As Rectangle = RC
        ' Fill width is the client width scaled by progress; 200 pixels at 0.35 gives 70.
        RF.Width = Convert.ToInt32(RF.Width * m_progress)

        Dim nearFormat As StringFormat = New StringFormat
        nearFormat.Alignment = StringAlignment.Near
        nearFormat.LineAlignment = StringAlignment.Center
        nearFormat.FormatFlags = StringFormatFlags.NoWrap
        nearFormat.Trimming = StringTrimming.EllipsisCharacter

        Dim farFormat As StringFormat = New StringFormat
        farFormat.Alignment = StringAlignment.Far
        farFormat.LineAlignment = StringAlignment.Center
        farFormat.FormatFlags = StringFormatFlags.NoWrap
        farFormat.Trimming = StringTrimming.EllipsisCharacter

        Dim BL As SolidBrush = New SolidBrush(ForeColor)
        Dim BF As SolidBrush = New SolidBrush(SystemColors.HighlightText)
        Dim HL As SolidBrush = New SolidBrush(SystemColors.Highlight)


        If String.IsNullOrEmpty(Me.Text) = False Then
            e.Graphics.DrawString(Me.Text, Font, BL, RT, nearFormat)
        End If
        ' Percentage and step count are both right-aligned in the same rectangle.
        If Me.m_bIncludePercentage = True Then e.Graphics.DrawString(String.Format("{0:0}%", Me.m_progress * 100.0), Font, BL, RT, farFormat)
        If Me.m_bIncludeSteps = True Then e.Graphics.DrawString(String.Format("{0} of {1}", Me.m_step, Me.m_steps), Font, BL, RT, farFormat)

        ' The filled bar covers the first text pass. The clip then limits the second pass to the
        ' filled area only.
        e.Graphics.FillRectangle(HL, RF)
        e.Graphics.SetClip(RF)

        If String.IsNullOrEmpty(Me.Text) = False Then
            e.Graphics.DrawString(Me.Text, Font, BF, RT, nearFormat)
        End If
        If Me.m_bIncludePercentage = True Then e.Graphics.DrawString(String.Format("{0:0}%", Me.m_progress * 100.0), Font, BF, RT, farFormat)
        If Me.m_bIncludeSteps = True Then e.Graphics.DrawString(String.Format("{0} of {1}", Me.m_step, Me.m_steps), Font, BF, RT, farFormat)

        ' Clears the clip so later drawing on this Graphics is not confined to the filled area.
        e.Graphics.ResetClip()

        nearFormat.Dispose()
        farFormat.Dispose()
        BL.Dispose()
        BF.Dispose()
        HL.Dispose()

    End Sub

    ''' <summary>
    ''' Left empty because everything is already drawn in OnPaintBackground.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

End Class
End Namespace
