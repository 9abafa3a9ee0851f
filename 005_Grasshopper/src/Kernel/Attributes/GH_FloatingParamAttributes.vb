' Lays out and draws a free-standing parameter on the canvas. It shows either a fixed-size icon
' capsule or a capsule sized to the nickname, with any state tags placed along its left edge. The
' constructor runs Layout, which computes Bounds around Pivot, keeps the rectangle from before the
' tags are added in m_textBounds, and caches the owner's state tags. Render and SetupTooltip read
' that cached state, so they show whatever the last Layout produced. Tag tooltips take priority
' over the base tooltip.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Attributes
    Public Class GH_FloatingParamAttributes
        Inherits GH_Attributes(Of IGH_Param)

#Region "Members"
        ''' <summary>
        ''' Also the minimum width in text mode. The icon-mode offset of 25 in Layout is half of
        ''' this width, which centres the capsule on Pivot.
        ''' </summary>
        Public Const DefaultWidth As Int32 = 50
        ''' <summary>
        ''' Icon-mode height; the vertical offset of 12 in Layout is half of this value.
        ''' </summary>
        Public Const IconHeight As Int32 = 24
        ''' <summary>
        ''' Fixed height of the text-mode capsule, which Layout centres vertically on Pivot.
        ''' </summary>
        Public Const TextHeight As Int32 = 20

        ''' <summary>
        ''' Nothing when the owner has no state tags, so readers need only a null check. Layout
        ''' replaces it, and Render and SetupTooltip only read it.
        ''' </summary>
        Private m_stateTags As GH_StateTagList
        ''' <summary>
        ''' Capsule rectangle before the tags widened Bounds. Render passes it as the text box so
        ''' the nickname stays where it was measured.
        ''' </summary>
        Private m_textBounds As Rectangle
#End Region

#Region "Constructor"
        Public Sub New(ByVal param As IGH_Param)
            MyBase.New(param)
            ' Runs Layout at once so Bounds, m_textBounds and the tags are valid before the first
            ' render or tooltip request.
            PerformLayout()
        End Sub
#End Region

        Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
            ' State tags get the first chance to fill the tooltip; the base tooltip is used only
            ' when no tag made e valid.
            If (m_stateTags IsNot Nothing) Then
                m_stateTags.SetupTooltip(point, e)
                If (e.Valid) Then Exit Sub
            End If

            MyBase.SetupTooltip(point, e)
        End Sub

        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            Dim modifiers As Keys = Control.ModifierKeys

            ' Double-click handling is left entirely to the base class.
            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function

        Protected Overrides Sub Layout()
            'Calculate bounds. Do not change the width or the height. 
            If (IsIconMode(Owner.IconDisplayMode)) Then
                'When the component is in icon display mode.

                'Create bounds that depend on a fixed icon-size.
                Bounds = New RectangleF(Pivot.X - 25, Pivot.Y - 12, DefaultWidth, IconHeight)
                ' Snaps Bounds to an integer Rectangle so the capsule edges fall on whole pixels.
                Bounds = GH_Convert.ToRectangle(Bounds)

            Else
                'When the component is in standard display mode. 

                'Create bounds that depend on the size of the name plus padding.
                Dim nameWidth As Int32 = GH_FontServer.MeasureString(Owner.NickName, GH_FontServer.StandardAdjusted).Width
                ' Adds 10 px of padding to the measured nickname width, with DefaultWidth as the
                ' floor. A 62 px name gives 72; a 30 px name gives 40, which is raised to 50.
                Dim rectWidth As Single = Math.Max(nameWidth + 10, GH_FloatingParamAttributes.DefaultWidth)

                ' Centres the box on Pivot. For a width of 72 at Pivot (100, 100), the box is Left
                ' 64, Top 90, 72 by 20.
                Bounds = New RectangleF(Pivot.X - (0.5F * rectWidth), Pivot.Y - (0.5F * TextHeight), rectWidth, TextHeight)
                Bounds = GH_Convert.ToRectangle(Bounds)
            End If

            ' Captured before the tags are merged in, so it stays the bare capsule rectangle.
            m_textBounds = GH_Convert.ToRectangle(Bounds)

            'Take all State tags and place them inside the object's Bounds.
            Me.m_stateTags = Owner.StateTags
            ' An empty tag list is treated the same as having no tags.
            If (Me.m_stateTags.Count = 0) Then Me.m_stateTags = Nothing

            If (Me.m_stateTags IsNot Nothing) Then
                ' Tags are placed against the capsule rectangle, growing toward the left.
                Me.m_stateTags.Layout(GH_Convert.ToRectangle(Bounds), GH_StateTagLayoutDirection.Left)

                Dim boxTags As Rectangle = m_stateTags.BoundingBox
                If Not (boxTags.IsEmpty) Then
                    ' Adds 3 px of horizontal padding on each side of the tags; the union then
                    ' widens Bounds so clicks and redraws cover them.
                    boxTags.Inflate(3, 0)
                    Bounds = RectangleF.Union(Bounds, boxTags)
                End If
            End If
        End Sub
        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Wires
                    ' Wires are drawn only when the parameter has sources.
                    If (Owner.SourceCount > 0) Then
                        RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
                    End If

                Case GH_CanvasChannel.Objects
                    ' Skips drawing when Bounds is outside the viewport, allowing a 10 px margin.
                    If Not (canvas.Viewport.IsVisible(Bounds, 10)) Then Exit Sub

                    'If the object supports previews, we're allowed to respect
                    'the hidden tag.
                    Dim hidden As Boolean = True
                    ' Objects without preview support are always drawn in the hidden style.
                    If TypeOf Owner Is IGH_PreviewObject Then
                        hidden = DirectCast(Owner, IGH_PreviewObject).Hidden
                    End If

                    'Render the component capsule.
                    Dim capsule As GH_Capsule = Nothing
                    If IsIconMode(Owner.IconDisplayMode) Then
                        'Create the component capsule
                        capsule = GH_Capsule.CreateCapsule(Bounds, GH_CapsuleRenderEngine.GetImpliedPalette(Owner))
                    Else
                        'Create the component capsule
                        capsule = GH_Capsule.CreateTextCapsule(Bounds, m_textBounds, GH_CapsuleRenderEngine.GetImpliedPalette(Owner), Owner.NickName)
                    End If

                    ' Grips are attached at the grip heights the base class computes.
                    If (HasInputGrip) Then capsule.AddInputGrip(InputGrip.Y)
                    If (HasOutputGrip) Then capsule.AddOutputGrip(OutputGrip.Y)

                    If IsIconMode(Owner.IconDisplayMode) Then
                        'Draw the capsule
                        Dim cBox As Rectangle = capsule.Box_Content
                        ' The icon box starts at the right edge of the tags, so the icon is
                        ' centred in the remaining space instead of under the tags.
                        If m_stateTags IsNot Nothing AndAlso m_stateTags.Count > 0 Then
                            Dim tagsBounds As Rectangle = m_stateTags.BoundingBox
                            cBox = Rectangle.FromLTRB(tagsBounds.Right, cBox.Y, cBox.Right, cBox.Bottom)
                        End If

                        ' Locked objects get the locked flag and the locked icon variant.
                        If (Owner.Locked) Then
                            capsule.Render(graphics, Selected, True, hidden)
                            capsule.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24_Locked, cBox, 0, 1)
                        Else
                            capsule.Render(graphics, Selected, False, hidden)
                            capsule.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24, cBox, 0, 1)
                        End If

                        If Owner.Obsolete Then
                            ' The obsolete overlay appears only when the canvas setting allows it.
                            If CentralSettings.CanvasObsoleteTags Then
                                GH_GraphicsUtil.RenderObjectOverlay(graphics, Owner, cBox)
                            End If
                        End If
                    Else
                        'Draw the capsule
                        capsule.Render(graphics, Selected, Owner.Locked, hidden)
                    End If

                    ' A new capsule is built on every render pass, so it is disposed here once
                    ' drawing is finished.
                    capsule.Dispose()

                    If (Me.m_stateTags IsNot Nothing) Then
                        ' Tags are drawn after the capsule so they sit on top of it.
                        Me.m_stateTags.RenderStateTags(graphics)
                    End If

                Case Else
                    ' All other channels fall back to the base rendering.
                    MyBase.Render(canvas, graphics, channel)
            End Select
        End Sub
    End Class
End Namespace
