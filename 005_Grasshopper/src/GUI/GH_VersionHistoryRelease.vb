' A control that shows one release from version-history text. PopulateRelease parses the lines
' into a version header and three text boxes (messages, features, bug fixes), and hides any box
' that stays empty. LayoutRelease sizes the control: collapsed, it shows only the header;
' expanded, it stacks the visible boxes beneath it. The ContentPanel paint handler then draws an
' outline, plus a titled frame around each visible box. Clicking the header toggles Expanded,
' whose setter re-runs the layout, and so does any resize. PopulateRelease should come before
' layout so that measurements use the current text.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Partial Class GH_VersionHistoryRelease
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub


#Region "Data assignment"
    ''' <summary>
    ''' Only lines indented by two spaces or a tab can become entries, and their marker picks the
    ''' box. The marker and the space after it are replaced by VBBullet and a space. For example, "
    ''' ● Added X" is trimmed, stripped to "Added X", and appended to FeatureList with the bullet
    ''' prefix.
    ''' </summary>
    Public Sub PopulateRelease(lines As IEnumerable(Of String))

        ' Clearing first lets the same control be repopulated without keeping text from an earlier
        ' release.
        MessageList.Clear()
        FeatureList.Clear()
        BugFixList.Clear()
        VersionText.Text = String.Empty

        For Each line As String In lines

            If String.IsNullOrEmpty(line) Then Continue For
            If line.StartsWith("#") Then Continue For

            ' A later Version line overwrites an earlier one, so the last one wins.
            If line.StartsWith("Version", StringComparison.OrdinalIgnoreCase) Then
                VersionText.Text = line
                Continue For
            End If

            ' Unindented lines that are neither comments nor version headers are ignored.
            If line.StartsWith("  ") OrElse line.StartsWith(vbTab) Then

                line = line.Trim()
                If line.Length = 0 Then Continue For

                If line.StartsWith("‼ ") Then
                    line = line.Substring(2)
                    ' A marker with nothing after it is consumed but adds no entry.
                    If line.Length > 0 Then
                        line = VBBullet & VBSpace & line
                        ' The newline goes only between entries, so no blank line inflates the
                        ' height measured in LayoutRelease.
                        If MessageList.TextLength = 0 Then
                            MessageList.AppendText(line)
                        Else
                            MessageList.AppendText(Environment.NewLine & line)
                        End If
                    End If
                    Continue For
                End If

                If line.StartsWith("● ") Then
                    line = line.Substring(2)
                    If line.Length > 0 Then
                        line = VBBullet & VBSpace & line
                        If FeatureList.TextLength = 0 Then
                            FeatureList.AppendText(line)
                        Else
                            FeatureList.AppendText(Environment.NewLine & line)
                        End If
                    End If
                    Continue For
                End If

                If line.StartsWith("○ ") Then
                    line = line.Substring(2)
                    If line.Length > 0 Then
                        line = VBBullet & VBSpace & line
                        If BugFixList.TextLength = 0 Then
                            BugFixList.AppendText(line)
                        Else
                            BugFixList.AppendText(Environment.NewLine & line)
                        End If
                    End If
                    Continue For
                End If

            End If

        Next

        If (VersionText.Text.Length = 0) Then
            VersionText.Text = "Unspecified version"
        End If

        ' When expanded, LayoutRelease recomputes visibility from the same TextLength test, so
        ' these flags only matter until the next layout.
        If (MessageList.TextLength = 0) Then
            MessageList.Visible = False
        End If
        If (FeatureList.TextLength = 0) Then
            FeatureList.Visible = False
        End If
        If (BugFixList.TextLength = 0) Then
            BugFixList.Visible = False
        End If

    End Sub
#End Region

#Region "Layout and appearance"
    Private Const VBBullet As String = ChrW(&H25CF)
    Private Const VBSpace As String = ChrW(&H20)

    ''' <summary>
    ''' For a width of 400, each box sits at x + 15 and is 370 wide. The header ends at y 22, so the
    ''' first box starts at 52. Each box height is the wrapped text height at that width plus 5,
    ''' measured against a 5000-pixel height cap.
    ''' </summary>
    Public Sub LayoutRelease()

        Const sep As Integer = 15 'vertical separation between elements
        Const sepText As Integer = 2 * sep 'vertical separation between text and b
        Const x0 As Integer = 30

        Dim bnd As Rectangle = Me.ClientRectangle

        'Create basic versionText bounds
        Me.VersionText.SetBounds(bnd.X, bnd.Y, bnd.Width, 22)

        If (Me.Expanded) Then

            'Now figure out y layout of components
            Dim sum_height As Integer = Me.VersionText.Bottom
            ' The 30-pixel gap leaves room for the 16-pixel title strip that PaintBlockBorder
            ' draws above each box.
            sum_height += 30

            'Now initialize vertical bounds for major textboxes.
            Me.MessageList.Visible = (Me.MessageList.TextLength > 0)
            Me.FeatureList.Visible = (Me.FeatureList.TextLength > 0)
            Me.BugFixList.Visible = (Me.BugFixList.TextLength > 0)

            If (Me.MessageList.Visible) Then
                Dim sz As Size = TextRenderer.MeasureText(Me.MessageList.Text, Me.MessageList.Font, New Size(bnd.Width - sepText, 5000))
                Me.MessageList.SetBounds(bnd.X + sep, sum_height, bnd.Width - sepText, sz.Height + 5)
                sum_height = Me.MessageList.Bottom + 30
            End If

            If (Me.FeatureList.Visible) Then
                Dim last_pos As Point = Me.MessageList.GetPositionFromCharIndex(Me.MessageList.TextLength - 1)
                Dim sz As Size = TextRenderer.MeasureText(Me.FeatureList.Text, Me.FeatureList.Font, New Size(bnd.Width - sepText, 5000))
                Me.FeatureList.SetBounds(bnd.X + sep, sum_height, bnd.Width - sepText, sz.Height + 5)
                sum_height = Me.FeatureList.Bottom + 30
            End If

            If (Me.BugFixList.Visible) Then
                Dim sz As Size = TextRenderer.MeasureText(Me.BugFixList.Text, Me.BugFixList.Font, New Size(bnd.Width - sepText, 5000))
                Me.BugFixList.SetBounds(bnd.X + sep, sum_height, bnd.Width - sepText, sz.Height + 5)
                sum_height = Me.BugFixList.Bottom + 30
            End If

            ' The control ends 30 pixels below the last visible box, or 30 below the header when
            ' no box is visible.
            Me.Height = sum_height

        Else

            ' Collapsed, the height is 22 + 10 = 32. The paint handler's outline, inset 10 from
            ' the bottom, then encloses exactly the header.
            Me.Height = (Me.VersionText.Height + 10)
            Me.MessageList.Visible = False
            Me.FeatureList.Visible = False
            Me.BugFixList.Visible = False

        End If

        ' Repainting redraws the frames at the positions just assigned.
        Me.ContentPanel.Refresh()
    End Sub

    Private m_expanded As Boolean = False
    Public Property Expanded As Boolean
        Get
            Return m_expanded
        End Get
        Set(value As Boolean)
            ' Layout runs on every assignment, even when the value is unchanged.
            m_expanded = value
            Me.LayoutRelease()
        End Set
    End Property

    Private Sub ContentPanel_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles ContentPanel.Paint
        e.Graphics.Clear(ContentPanel.BackColor)


        Dim l As Integer = Me.ClientRectangle.Left
        Dim r As Integer = Me.ClientRectangle.Right - 1
        Dim t As Integer = Me.ClientRectangle.Top
        Dim b As Integer = Me.ClientRectangle.Bottom - 10
        Dim pen As New Pen(Me.VersionText.BackColor, 2.0!)
        e.Graphics.DrawRectangle(pen, Rectangle.FromLTRB(l, t, r, b))
        pen.Dispose()

        If (MessageList.Visible) Then
            PaintBlockBorder(e.Graphics, MessageList, "Important messages:")
        End If
        If (FeatureList.Visible) Then
            PaintBlockBorder(e.Graphics, FeatureList, "New features:")
        End If
        If (BugFixList.Visible) Then
            PaintBlockBorder(e.Graphics, BugFixList, "Bug fixes:")
        End If

    End Sub

    ''' <summary>
    ''' The frame extends 5 pixels left, 4 right and 16 above the control. Its top 16 rows are a
    ''' header shaded by blending in black at alpha 20, and its border blends black at alpha 100.
    ''' The caption is drawn in the border colour, one point smaller than the control's font, inset
    ''' 5 pixels and vertically centred in the header.
    ''' </summary>
    Private Sub PaintBlockBorder(graphics As Graphics, control As Control, text As String)
        Dim fill_col As Color = control.BackColor
        Dim head_col As Color = GH_GraphicsUtil.BlendColour(control.BackColor, Color.FromArgb(20, Color.Black))
        Dim bord_col As Color = GH_GraphicsUtil.BlendColour(control.BackColor, Color.FromArgb(100, Color.Black))
        Dim bnd As Rectangle = Rectangle.FromLTRB(control.Left - 5, control.Top - 16, control.Right + 4, control.Bottom)
        Dim head As Rectangle = Rectangle.FromLTRB(control.Left - 5, control.Top - 16, control.Right + 4, control.Top)
        Dim text_bnd As Rectangle = head
        text_bnd.Inflate(-5, 0)

        Dim brush As New SolidBrush(fill_col)
        graphics.FillRectangle(brush, bnd) : brush.Dispose()
        brush = New SolidBrush(head_col)
        graphics.FillRectangle(brush, head) : brush.Dispose()
        Dim pen As New Pen(bord_col)
        graphics.DrawRectangle(pen, bnd) : pen.Dispose()

        ' A new font is created on every paint, so it is disposed at the end.
        Dim font As Font = GH_FontServer.NewFont(control.Font.FontFamily, control.Font.Size - 1.0F)
        Dim subtle_brush As SolidBrush = New SolidBrush(bord_col)
        Dim sf As New StringFormat : sf.Alignment = StringAlignment.Near : sf.LineAlignment = StringAlignment.Center
        graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        graphics.DrawString(text, font, subtle_brush, text_bnd, sf)

        font.Dispose()
        subtle_brush.Dispose()
        sf.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Re-laying out on resize keeps box widths and text wrapping in step with the control's width.
    ''' </summary>
    Private Sub GH_VersionHistoryRelease_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
        LayoutRelease()
    End Sub

    Private Sub VersionText_Click(sender As System.Object, e As System.EventArgs) Handles VersionText.Click
        ' This goes through the property so the setter re-runs the layout.
        Expanded = Not Expanded
    End Sub
End Class
End Namespace
