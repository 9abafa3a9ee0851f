' Draws a geometry cache on the canvas as a capsule with its name and a 24-pixel button at the
' right end, and turns clicks on that button into a push or a pull. The owner's CurrentCacheAction
' drives the button icon, hover highlight, tooltip text and click behaviour, so the display
' matches what a click would do. Mouse-move handling tracks whether the pointer is over the
' button. The capsule is built lazily in PrepareForRender and discarded whenever the layout
' expires.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
Public Class GH_GeometryCacheAttributes
    Inherits Grasshopper.Kernel.Attributes.GH_Attributes(Of GH_GeometryCache)

    ''' <summary>
    ''' True while the pointer is over the button; RespondToMouseMove sets and clears it and
    ''' RenderButtonIcon reads it for the highlight.
    ''' </summary>
    Dim _iconHover As Boolean = False

#Region "Icons"
    ''' <summary>
    ''' Shared by every instance and shown on the button in write and read mode.
    ''' </summary>
    Private Shared m_iconWrite As Bitmap = My.Resources.Res_ObjectIcons.Param_WriteCache_24x24
    Private Shared m_iconRead As Bitmap = My.Resources.Res_ObjectIcons.Param_ReadCache_24x24
#End Region

    Public Sub New(owner As GH_GeometryCache)
        MyBase.New(owner)
        ' Starts at 100 by 26; Layout keeps the height and widens the bounds to fit the name.
        Me.Bounds = New RectangleF(New PointF(), New Size(100, 26))
    End Sub

    ''' <summary>
    ''' A left click inside the button runs the same push or pull as the menu. It is answered with
    ''' Capture even when the action is None, so such clicks never reach the base handler.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(sender As Grasshopper.GUI.Canvas.GH_Canvas, e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse

        If (e.Button = System.Windows.Forms.MouseButtons.Left) Then

            If (CType(ButtonArea, RectangleF).Contains(e.CanvasLocation)) Then
                Select Case (MyBase.Owner.CurrentCacheAction)
                    Case GH_GeometryCache.CacheAction.Write
                        MyBase.Owner.WriteGeometryCache()
                        MyBase.Owner.OnDisplayExpired(True)
                        MyBase.Owner.OnPreviewExpired(True)
                    Case GH_GeometryCache.CacheAction.Read
                        MyBase.Owner.ReadGeometryCache()
                        MyBase.Owner.ExpireSolution(True)
                End Select

                Return GH_ObjectResponse.Capture
            End If

        End If

        Return MyBase.RespondToMouseDown(sender, e)

    End Function

    ''' <summary>
    ''' Only moves with no mouse button pressed change the hover state. Entering the button sets the
    ''' flag, repaints and captures; leaving clears it, repaints and releases. Moves that stay on
    ''' the same side cause no repaint.
    ''' </summary>
    Public Overrides Function RespondToMouseMove(sender As Grasshopper.GUI.Canvas.GH_Canvas, e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse

        If (e.Button = System.Windows.Forms.MouseButtons.None) Then

            If (CType(ButtonArea, RectangleF).Contains(e.CanvasLocation)) Then
                If (_iconHover) Then
                    Return GH_ObjectResponse.Handled
                Else
                    _iconHover = True
                    sender.Invalidate()
                    Return GH_ObjectResponse.Capture
                End If
            Else
                If Not _iconHover Then
                    Return MyBase.RespondToMouseMove(sender, e)
                Else
                    _iconHover = False
                    sender.Invalidate()
                    Return GH_ObjectResponse.Release
                End If
            End If

        End If

        Return MyBase.RespondToMouseMove(sender, e)

    End Function

    ''' <summary>
    ''' The title is the owner's path name, or a fixed phrase when unnamed. Over the button, the
    ''' text explains the mode by checking the name, then wiring at both ends, then inputs, in the
    ''' same order CurrentCacheAction uses. Elsewhere the owner's normal description is shown.
    ''' </summary>
    Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As Grasshopper.GUI.GH_TooltipDisplayEventArgs)

        If (MyBase.Owner.NickName.Length = 0) Then
            e.Title = "Unnamed Geometry Cache"
        Else
            e.Title = Me.PathName
        End If

        If (CType(Me.ButtonArea, RectangleF).Contains(canvasPoint)) Then

            If (MyBase.Owner.NickName.Length = 0) Then
                e.Text = "You must assign a name to this Cache object" & System.Environment.NewLine _
                & "before it becomes operational."
                e.Icon = CacheIcon
                Return
            End If

            If (MyBase.Owner.Sources.Count > 0 AndAlso MyBase.Owner.Recipients.Count > 0) Then
                e.Text = "This Cache object behaves as a normal Geometry" & System.Environment.NewLine _
                & "Parameter while it is connected at both ends."
                e.Icon = CacheIcon
                Return
            End If

            If (MyBase.Owner.Sources.Count > 0) Then
                e.Text = "Click here to bake the geometry cache."
                e.Icon = CacheIcon
                Return
            End If

            e.Text = "Click here to load the geometry cache" & System.Environment.NewLine _
            & "from the Rhino document."
            e.Icon = CacheIcon
            Return

        End If

        e.Text = MyBase.Owner.Description
        e.Description = MyBase.Owner.InstanceDescription
        e.Icon = MyBase.Owner.Icon_24x24

    End Sub

    Private _capsule As GH_Capsule = Nothing
    ''' <summary>
    ''' Disposing the capsule forces PrepareForRender to rebuild it with the new bounds and the
    ''' current message palette.
    ''' </summary>
    Public Overrides Sub ExpireLayout()

        MyBase.ExpireLayout()
        If Not (_capsule Is Nothing) Then
            _capsule.Dispose()
            _capsule = Nothing
        End If

    End Sub
    ''' <summary>
    ''' The width is the measured name plus 10 pixels of padding and 26 for the button, but never
    ''' under 100: a name 80 pixels wide gives 116, and one 40 pixels wide gives 100.
    ''' </summary>
    Protected Overrides Sub Layout()

        Dim textSize As Size = GH_Convert.ToSize(GH_FontServer.MeasureString(MyBase.Owner.NickName, GH_FontServer.Standard))
        Dim width As Integer = System.Math.Max(textSize.Width + 10 + 26, 100)

        Dim bounds As RectangleF = MyBase.Bounds
        bounds.Location = Me.Pivot
        bounds.Width = width
        MyBase.Bounds = GH_Convert.ToRectangle(bounds)

    End Sub

    ''' <summary>
    ''' A 24 by 24 square centred 13 pixels left of the right edge and halfway down the bounds; e.g.
    ''' bounds from x 0 to 100 and y 0 to 26 put its corner at (75, 1).
    ''' </summary>
    Private ReadOnly Property ButtonArea As System.Drawing.Rectangle
        Get

            Dim anchor As New System.Drawing.PointF(Me.Bounds.Right - 13.0F, 0.0F)
            anchor.Y = Me.Bounds.Y + 0.5F * Me.Bounds.Height
            anchor.X -= 12.0F
            anchor.Y -= 12.0F

            Return New Rectangle(Convert.ToInt32(System.Math.Floor(anchor.X)), Convert.ToInt32(System.Math.Floor(anchor.Y)), 24, 24)

        End Get
    End Property

    ''' <summary>
    ''' Idle caches show the owner's normal or locked icon, while write and read modes show the
    ''' shared push and pull bitmaps.
    ''' </summary>
    Private ReadOnly Property CacheIcon As Bitmap
        Get

            Select Case MyBase.Owner.CurrentCacheAction
                Case GH_GeometryCache.CacheAction.None
                    If (MyBase.Owner.Locked) Then
                        Return MyBase.Owner.Icon_24x24_Locked
                    Else
                        Return MyBase.Owner.Icon_24x24
                    End If
                Case GH_GeometryCache.CacheAction.Write
                    Return m_iconWrite
                Case GH_GeometryCache.CacheAction.Read
                    Return m_iconRead
            End Select

            Return MyBase.Owner.Icon_24x24

        End Get
    End Property

    ''' <summary>
    ''' Built once per layout, so the palette reflects the message level at build time and changes
    ''' to it show only after the layout expires.
    ''' </summary>
    Protected Overrides Sub PrepareForRender(canvas As GH_Canvas)

        If (Me._capsule Is Nothing) Then

            Dim palette As GH_Palette = GH_Palette.Normal
            Select Case MyBase.Owner.RuntimeMessageLevel
                Case GH_RuntimeMessageLevel.Warning
                    palette = GH_Palette.Warning
                Case GH_RuntimeMessageLevel.Error
                    palette = GH_Palette.Error
            End Select

            Me._capsule = GH_Capsule.CreateCapsule(GH_Convert.ToRectangle(Bounds), palette)
            Me._capsule.AddInputGrip(Me.InputGrip.Y)
            Me._capsule.AddOutputGrip(Me.OutputGrip.Y)

        End If
    End Sub
    ''' <summary>
    ''' Nothing is drawn on the objects channel until PrepareForRender has built the capsule.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)

        Select Case channel
            Case GH_CanvasChannel.Wires
                RenderIncomingWires(canvas.Painter, MyBase.Owner.Sources, MyBase.Owner.WireDisplay)
            Case GH_CanvasChannel.Objects
                If Not (Me._capsule Is Nothing) Then
                    Me._capsule.Render(graphics, Me.Selected, MyBase.Owner.Locked, MyBase.Owner.Hidden)
                    RenderTextBox(canvas)
                    RenderButtonIcon(canvas)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Skipped below half zoom. The box leaves out the 26-pixel button strip and is inset 3 pixels
    ''' sideways and 4 vertically. Fill opacity up to 150, and edge and text up to 255, are blended
    ''' by zoom between 0.5 and 0.8. Unnamed caches show "???".
    ''' </summary>
    Private Sub RenderTextBox(canvas As GH_Canvas)

        If (canvas.Viewport.Zoom < 0.5) Then
            Return
        End If

        Dim textBox As System.Drawing.Rectangle = GH_Convert.ToRectangle(Bounds)
        textBox.Width -= 26
        textBox.Inflate(-3, -4)

        Dim style As GH_PaletteStyle = Grasshopper.GUI.Canvas.GH_CapsuleRenderEngine.GetImpliedStyle(_capsule.Palette, Me.Selected, MyBase.Owner.Locked, MyBase.Owner.Hidden)

        Dim alpha As Integer = Grasshopper.GUI.GH_GraphicsUtil.BlendInteger(0.5, 0.8, 0, 150, canvas.Viewport.Zoom)
        Dim edge As Integer = Grasshopper.GUI.GH_GraphicsUtil.BlendInteger(0.5, 0.8, 0, 255, canvas.Viewport.Zoom)
        Dim text As Integer = Grasshopper.GUI.GH_GraphicsUtil.BlendInteger(0.5, 0.8, 0, 255, canvas.Viewport.Zoom)

        Dim borderPen As New System.Drawing.Pen(Color.FromArgb(edge, style.Edge))
        Dim areaBrush As New SolidBrush(Color.FromArgb(alpha, Color.White))
        Dim textBrush As New SolidBrush(Color.FromArgb(text, style.Text))

        canvas.Graphics.FillRectangle(areaBrush, textBox)
        canvas.Graphics.DrawRectangle(borderPen, textBox)

        canvas.SetSmartTextRenderingHint()
        Dim textVal As String = MyBase.Owner.NickName
        If (textVal.Length = 0) Then
            textVal = "???"
        End If
        canvas.Graphics.DrawString(textVal, GH_FontServer.StandardAdjusted, textBrush, textBox, GH_TextRenderingConstants.CenterCenter)

        borderPen.Dispose()
        areaBrush.Dispose()
        textBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Also skipped below half zoom. The highlight is drawn only while hovered in read or write
    ''' mode, and the icon is shifted one pixel right and down within the button.
    ''' </summary>
    Private Sub RenderButtonIcon(canvas As GH_Canvas)

        If (canvas.Viewport.Zoom < 0.5) Then
            Return
        End If

        Dim buttonBounds As Rectangle = Me.ButtonArea
        If (_iconHover) Then
            If (MyBase.Owner.CurrentCacheAction = GH_GeometryCache.CacheAction.Read OrElse MyBase.Owner.CurrentCacheAction = GH_GeometryCache.CacheAction.Write) Then
                GH_GraphicsUtil.RenderHighlightBox(canvas.Graphics, buttonBounds, 2)
            End If
        End If

        buttonBounds.X += 1
        buttonBounds.Y += 1
        GH_GraphicsUtil.RenderIcon(canvas.Graphics, CType(buttonBounds, RectangleF), Me.CacheIcon)

    End Sub

End Class
End Namespace
