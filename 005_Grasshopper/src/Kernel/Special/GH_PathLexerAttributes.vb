' Lays out and draws the Path Mapper's canvas box: a capsule whose height grows with the number of
' mask pairs, showing each pair as a source box and a target box joined by an arrow.
' Layout_Internal derives the bounds from the pair count, and ExpireLayout_Internal discards the
' cached capsule. Render_CreateUIObjects then rebuilds the capsule with a palette taken from the
' owner's runtime message level, and Render_Internal draws it along with the rows. A left
' double-click inside the content box opens the owner's mapping editor.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Special

    Public Class GH_PathLexerAttributes
        Inherits GH_ResizableAttributes(Of GH_PathLexer)

        ''' <summary>
        ''' Cached capsule, built lazily in Render_CreateUIObjects and disposed on every layout
        ''' expiry so that it picks up new bounds and the current message level.
        ''' </summary>
        Private m_lex_box As GH_Capsule

        ''' <summary>
        ''' Creates a new instance of a GH_Attributes object.
        ''' </summary>
        ''' <param name="nOwner">Component to use as container object.</param>
        Public Sub New(ByVal nOwner As GH_PathLexer)
            MyBase.New(nOwner)
            ' Starts at 125 by 40; Layout_Internal later recomputes the height from the pair
            ' count.
            Me.BoundingBox = New Rectangle(0, 0, 125, 40)
            Me.ContentBox = Me.BoundingBox
        End Sub

        Public Overloads Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If e.Button = MouseButtons.Left Then
                ' Double-clicks outside the content box, or with any other button, fall through to
                ' the base handling.
                If Me.ContentBox.Contains(e.CanvasLocation) Then

                    m_owner.DisplayLexerEditor()
                    Return GH_ObjectResponse.Handled

                End If
            End If

            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function

#Region "Custom UI Layout"

        Protected Overrides ReadOnly Property MinimumSize As Size
            Get
                Return New Size(100, 40)
            End Get
        End Property

        Protected Overrides ReadOnly Property SizingBorders As Padding
            Get
                ' Only the left and right edges get a border width. Whatever height results,
                ' Layout_Internal replaces it with one derived from the pair count.
                Return New Padding(6, 0, 6, 0)
            End Get
        End Property

        Protected Overrides Sub ExpireLayout_Internal()

            MyBase.ExpireLayout_Internal()

            If Not m_lex_box Is Nothing Then
                m_lex_box.Dispose()
                m_lex_box = Nothing
            End If

        End Sub

        Protected Overrides Sub Layout_Internal()

            ' Each row takes 20 plus a 2 gap, and 12 + 6 covers the 6 inset on both sides plus the
            ' further 4 inset used when drawing, minus the gap after the last row. For example, 3
            ' pairs give 84, leaving 84 - 12 - 8 = 64 = 3×20 + 2×2 for the rows, while 0 pairs
            ' give 18, which is raised to the minimum of 40.
            Dim height As Integer = 22 * m_owner.Lexers.Count + 12 + 6
            If height < Me.MinimumSize.Height Then
                height = Me.MinimumSize.Height
            End If

            ' Keeps the current width; only the height changes.
            Me.BoundingBox = New RectangleF(Me.Pivot, New Size(Convert.ToInt32(Me.BoundingBox.Width), height))
            Me.ContentBox = Me.BoundingBox
            ' The content box is the bounds inset by 6 on every side, the same panel that
            ' Render_Internal draws into.
            Me.m_contentbox.Inflate(-6, -6)

        End Sub

        Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GH_Canvas)

            If (m_lex_box Is Nothing) Then

                Dim style As GH_Palette = GH_Palette.Hidden
                ' Any level other than Warning or Error keeps the Hidden palette.
                Select Case m_owner.RuntimeMessageLevel
                    Case GH_RuntimeMessageLevel.Warning
                        style = GH_Palette.Warning
                    Case GH_RuntimeMessageLevel.Error
                        style = GH_Palette.Error
                End Select

                m_lex_box = New GH_Capsule(Me.BoundingBox, style, 20, 5)
                m_lex_box.AddInputGrip(Me.InputGrip.Y)
                m_lex_box.AddOutputGrip(Me.OutputGrip.Y)

            End If

        End Sub

#End Region

#Region "Custom UI Rendering"

        Protected Overrides Sub Render_Internal(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel)

            If iChannel = GH_CanvasChannel.Wires Then RenderConnections(iCanvas.Painter, m_owner.Sources, m_owner.WireDisplay)

            If iChannel = GH_CanvasChannel.Objects Then

                ' Skips drawing when the box, with a 10 unit margin, is not visible in the
                ' viewport.
                If Not iCanvas.Viewport.IsVisible(Me.BoundingBox, 10) Then Return
                m_lex_box.Render(iCanvas.Graphics, Me.Selected, m_owner.Locked, True, False)

                Dim brect As Rectangle = GH_Convert.ToRectangle(Me.BoundingBox)
                brect.Inflate(-6, -6)
                ' A translucent white panel inside the 6 inset, on which the rows or the warning
                ' icon are drawn.
                Dim bbrush As New SolidBrush(Color.FromArgb(50, Color.White))
                iCanvas.Graphics.FillRectangle(bbrush, brect)
                bbrush.Dispose()

                ' With no pairs, a warning icon is centred in the panel and clipped to it.
                If (m_owner.Lexers.Count = 0) Then
                    iCanvas.Graphics.SetClip(brect)

                    'Draw an icon showing no map has been specified.
                    Dim cx As Integer = Convert.ToInt32(Me.BoundingBox.X + 0.5 * Me.BoundingBox.Width)
                    Dim cy As Integer = Convert.ToInt32(Me.BoundingBox.Y + 0.5 * Me.BoundingBox.Height)
                    GH_GraphicsUtil.RenderUnscaledIcon(iCanvas.Graphics, My.Resources.Res_SignalIcons.Warning_24x24, cx, cy)
                    iCanvas.Graphics.ResetClip()

                Else

                    ' Rows are drawn only above half zoom. ClearType is used only at exactly 100%,
                    ' and anti-aliasing at every other zoom.
                    If iCanvas.Viewport.Zoom > 0.5F Then

                        If iCanvas.Viewport.Zoom = 1.0F Then
                            iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_ClearType
                        Else
                            iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_AntiAlias
                        End If

                        'Define colours
                        Dim col As Color = GH_GraphicsUtil.FadeColour(0.5, 0.8, iCanvas.Viewport.Zoom, Color.Black)
                        Dim ibrush As New SolidBrush(col)
                        Dim bordr As New SolidBrush(Color.FromArgb(col.A, Color.White))
                        Dim boxpen As New Pen(col)

                        'Define text formatting and draw the individual lexers. 
                        iCanvas.Graphics.SetClip(brect)
                        Dim rect As Rectangle = brect
                        rect.Inflate(-4, -4)
                        ' Reference point used to cap the left box when the two boxes do not fit
                        ' side by side.
                        Dim mx As Integer = brect.X + (rect.Width \ 2)

                        ' Single-line, centred text that is trimmed with an ellipsis when a box is
                        ' narrower than its mask.
                        Dim sfrm As New StringFormat(StringFormatFlags.NoWrap)
                        sfrm.Alignment = StringAlignment.Center
                        sfrm.LineAlignment = StringAlignment.Center
                        sfrm.Trimming = StringTrimming.EllipsisCharacter

                        Dim y As Integer = rect.Y
                        For Each lexer As GH_LexerCombo In m_owner.Lexers

                            Dim left_size As SizeF = GH_FontServer.MeasureString(lexer.Source.Mask, GH_FontServer.MonospacedSmall)
                            Dim right_size As SizeF = GH_FontServer.MeasureString(lexer.Target.Mask, GH_FontServer.MonospacedSmall)

                            ' Each box is its measured mask width plus 4; the source box is
                            ' anchored at the row's left edge and the target box at its right
                            ' edge.
                            Dim w1 As Integer = Convert.ToInt32(left_size.Width + 4.0F)
                            Dim w2 As Integer = Convert.ToInt32(right_size.Width + 4.0F)

                            Dim left_box As Rectangle = New Rectangle(rect.X, y, w1, 20)
                            Dim right_box As Rectangle = New Rectangle(rect.Right - w2, y, w2, 20)

                            'Make sure the A and B boxes do not overlap.
                            If (left_box.Width + right_box.Width + 10 > rect.Width) Then

                                ' When the widths plus a 10 gap exceed the row, the left box ends
                                ' at the larger of two values: the right box's left edge minus 10,
                                ' or its own right edge capped at mx - 5. The right box then
                                ' starts 10 further on. For example, with rect.X 4, width 100 and
                                ' mx 50, widths 70 and 60 give a left box from 4 to 45 and a right
                                ' box from 55 to 104.
                                Dim left_max As Integer = Math.Min(left_box.Right, mx - 5)

                                left_box = Rectangle.FromLTRB(left_box.X, left_box.Y, Math.Max(right_box.Left - 10, left_max), left_box.Bottom)
                                right_box = Rectangle.FromLTRB(left_box.Right + 10, right_box.Y, right_box.Right, right_box.Bottom)

                            End If

                            'Draw arrow first
                            DrawMappingArrow(iCanvas.Graphics, iCanvas.Viewport.Zoom, left_box, right_box)

                            'Draw boxes
                            iCanvas.Graphics.FillRectangle(bordr, left_box)
                            iCanvas.Graphics.FillRectangle(bordr, right_box)

                            iCanvas.Graphics.DrawRectangle(boxpen, left_box)
                            iCanvas.Graphics.DrawRectangle(boxpen, right_box)

                            'Text
                            iCanvas.Graphics.DrawString(lexer.Source.Mask, GH_FontServer.MonospacedSmall, ibrush, left_box, sfrm)
                            iCanvas.Graphics.DrawString(lexer.Target.Mask, GH_FontServer.MonospacedSmall, ibrush, right_box, sfrm)

                            y += 22 '20 unit high box plus 2 unit high separator.

                        Next

                        iCanvas.Graphics.ResetClip()

                        'dispose objects
                        sfrm.Dispose()
                        ibrush.Dispose()
                        bordr.Dispose()
                        boxpen.Dispose()

                    End If

                End If

                ' The shadow and outline are drawn last, in both the empty and the filled case.
                GH_GraphicsUtil.RectangleShadow(iCanvas.Graphics, brect, 10, 50)
                iCanvas.Graphics.DrawRectangle(Pens.Black, brect)

            End If
        End Sub

        ''' <summary>
        ''' Draws three stacked lines between the boxes at the row's mid-height (dark above, faint
        ''' in the middle, white below), then centres the mapping icon between the boxes on that
        ''' same height.
        ''' </summary>
        Private Sub DrawMappingArrow(G As Graphics, zoom As Single, A As Rectangle, B As Rectangle)

            ' Each alpha comes from BlendByte with the zoom, the same 0.5 and 0.8 values as the
            ' text colour, and end values 0 and 35, 100 or 150.
            Dim thin_pen As New Pen(Color.FromArgb(GH_GraphicsUtil.BlendByte(0.5, 0.8, 0, 35, zoom), Color.Black))
            Dim bold_pen As New Pen(Color.FromArgb(GH_GraphicsUtil.BlendByte(0.5, 0.8, 0, 100, zoom), Color.Black))
            Dim white_pen As New Pen(Color.FromArgb(GH_GraphicsUtil.BlendByte(0.5, 0.8, 0, 150, zoom), Color.White))

            Dim x0 As Integer = A.Right
            Dim x1 As Integer = B.Left
            Dim y As Integer = A.Top + (A.Height \ 2)

            G.DrawLine(bold_pen, x0, y - 1, x1, y - 1)
            G.DrawLine(thin_pen, x0, y + 0, x1, y + 0)
            G.DrawLine(white_pen, x0, y + 1, x1, y + 1)

            thin_pen.Dispose()
            bold_pen.Dispose()
            white_pen.Dispose()

            'Draw arrow in the middle
            Dim x As Integer = (x0 + x1) \ 2
            Dim image As Bitmap = My.Resources.Res_GUI.Mapping_Operator_14x15
            G.DrawImage(image, x - (image.Width \ 2), y - image.Height \ 2, image.Width, image.Height)
            image.Dispose()

        End Sub

#End Region

    End Class

End Namespace
