' Canvas attributes for a receiver. They keep a typed reference to the receiver next to the base
' owner and build a parameter box whose palette reflects the receiver's state. Rendering runs on
' two channels. The First channel draws fading rings around the input grip, followed by either
' wires to every source or a source-count tag. The Objects channel draws the box, with or without
' an icon, and skips it when it lies outside the viewport.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Parameters
    Public Class EH_ReceiverAttributes
        Inherits Grasshopper.Kernel.Attributes.EH_FloatingParamAttributes

        ''' <summary>
        ''' Typed copy of the owner; the constructor and the Owner setter keep it in step with the
        ''' base field.
        ''' </summary>
        Private m_Receiver As EH_Receiver
        Public Sub New(ByVal nOwner As EH_Receiver)
            MyBase.New(nOwner)
            m_Receiver = nOwner
        End Sub

        ''' <summary>
        ''' The copy points at the same receiver and takes the default attribute data from this
        ''' instance.
        ''' </summary>
        Public Overrides Function Duplicate() As IEH_Attributes
            Dim attr As EH_ReceiverAttributes
            attr = New EH_ReceiverAttributes(m_Receiver)
            attr.CopyDefaultData(Me)
            Return attr
        End Function

        Public Overrides Property Owner() As IEH_DefinitionObject
            Get
                Return MyBase.m_Owner
            End Get
            Set(ByVal value As IEH_DefinitionObject)

                ' Asserts when the value is Nothing or is not a receiver, then stores it in both
                ' fields anyway.
                If value Is Nothing OrElse TypeOf value Is EH_Receiver = False Then
                    ASSERT_Util.ASSERT((New Guid("{4d042ea1-f76b-43be-baa2-7f927cab130b}")), "Owner must be of type EH_Receiver")
                End If

                MyBase.m_Owner = CType(value, EH_Receiver)
                m_Receiver = CType(value, EH_Receiver)
            End Set
        End Property


        ''' <summary>
        ''' Shadows rather than overrides the base method. It builds the box only while
        ''' render_parambox is Nothing, so the palette is fixed by the state at creation time. The
        ''' palette is Warning with no sources, White in icon mode, and Black otherwise.
        ''' </summary>
        Protected Shadows Sub GenerateUIData_2()

            If MyBase.render_parambox IsNot Nothing Then Return

            Dim pbx_paltette As Canvas.EH_Box_Palette
            If Me.m_Receiver.SourceCount = 0 Then
                pbx_paltette = Canvas.EH_Box_Palette.Warning
            ElseIf Owner.IconDisplayMode = EH_IconDisplayMode.icon Then
                pbx_paltette = Canvas.EH_Box_Palette.White
            Else
                pbx_paltette = Canvas.EH_Box_Palette.Black
            End If
            Dim pbx_fonts As Font = EH_FontServer.Standard
            render_parambox = New Canvas.EH_UI_Box(m_contentbox, pbx_paltette, Owner.NickName, pbx_fonts, Canvas.EH_Box_TextOrientation.Horizontal, 8, 3)
            render_parambox.AddInputGrip(InputGrip.Y)
            render_parambox.AddOutputGrip(OutputGrip.Y)
        End Sub
        Protected Overrides Sub Render_Internal(ByVal iCanvas As Canvas.EH_Canvas, ByVal iChannel As Canvas.EH_CanvasChannel)
            ' Called at the start of every render, so the box exists before either channel uses
            ' it.
            Me.GenerateUIData_2()

            Select Case iChannel
                Case Canvas.EH_CanvasChannel.First
                    ' Draws seven rings with i = 6, 9, …, 24 as the radius around the input grip.
                    ' The alpha of each ring comes from BlendByte over the range 6 to 24, with end
                    ' values 100 and 10.
                    For i As Int32 = 6 To 24 Step 3
                        Dim aura As Pen = New Pen(Color.FromArgb(EH_GraphicsUtil.BlendByte(6.0, 24.0, 100, 10, i), Color.Black), 1.5)
                        iCanvas.Graphics.DrawEllipse(aura, Me.InputGrip.X - i, Me.InputGrip.Y - i, 2 * i, 2 * i)
                        aura.Dispose()
                    Next
                    ' Wires take priority over the tag, so the tag is drawn only when wires are
                    ' hidden.
                    If Me.m_Receiver.DrawWires = True Then
                        For Each SO As IEH_Param In MyBase.m_Owner.Sources
                            iCanvas.Painter.DrawConnection(SO.Attributes.OutputGrip, Me.InputGrip, EH_WireDirection.Right, EH_WireDirection.Left, SO.Attributes.Selected, Me.Selected, EH_ConnectionType.Wireless, False)
                        Next

                    ElseIf Me.m_Receiver.DrawTag = True Then
                        ' Three sources give "3►". The tag is right-aligned 3 pixels left of the
                        ' input grip and centred on it vertically.
                        Dim sText As String = String.Concat(Me.m_Receiver.SourceCount.ToString, "►")
                        Dim tptFont As Font = EH_FontServer.Large
                        Dim tptSize As SizeF = EH_FontServer.MeasureString(sText, tptFont)
                        iCanvas.Graphics.DrawString(sText, tptFont, Brushes.Black, Me.InputGrip.X - (tptSize.Width + 3), Me.InputGrip.Y - (0.5 * tptSize.Height))
                    End If

                Case Canvas.EH_CanvasChannel.Objects
                    ' Skips drawing when the bounding box, widened by 10, is outside the viewport.
                    If iCanvas.Viewport.IsVisible(m_boundingbox, 10) = False Then Exit Select
                    If Owner.IconDisplayMode = EH_IconDisplayMode.icon Then
                        Me.render_parambox.RenderToDevice(iCanvas.Graphics, Selected, True, False)
                        ' Falls back to a built-in black icon when the owner supplies none.
                        If m_Owner.Icon_24x24 Is Nothing Then
                            Me.render_parambox.RenderIconInBox(My.Resources.Default_24x24_BlackIcon, iCanvas.Graphics, Drawing2D.InterpolationMode.HighQualityBicubic, 0.5F, 0, 1)
                        Else
                            Me.render_parambox.RenderIconInBox(m_Owner.Icon_24x24, iCanvas.Graphics, Drawing2D.InterpolationMode.HighQualityBicubic, 0.5F, 0, 1)
                        End If
                    Else
                        Me.render_parambox.RenderToDevice(iCanvas.Graphics, Selected, True, True)
                    End If
            End Select

        End Sub

    End Class
End Namespace
