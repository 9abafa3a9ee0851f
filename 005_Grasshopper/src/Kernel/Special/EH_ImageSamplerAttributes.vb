' Sizes and paints the canvas box of an image sampler, filling it with the owner's display image
' or an error icon. The constructor sizes the box from the display image with a 6-pixel margin, or
' 150×150 without one. Layout_Internal then moves the box to the pivot, enforces a 60×60 minimum
' and insets the content box. Render_CreateUIObjects builds the framed box once and caches it in
' r_graphbox until ExpireLayout_Internal clears it; Render_Internal asserts and stops if that
' cache is empty. Painting runs from a checkered background through the image or icon to a
' shadowed, outlined edge.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Gradient
Imports System.Drawing.Drawing2D
Imports System.Drawing

Namespace Grasshopper.Kernel.Special
    Public Class EH_ImageSamplerAttributes
        Inherits EH_Attributes

#Region " Class Members "
        Protected m_Owner As EH_ImageSampler
        ''' <summary>
        ''' Cached frame built by Render_CreateUIObjects; Nothing means it must be rebuilt, so its
        ''' palette and grips follow the latest layout.
        ''' </summary>
        Protected r_graphbox As EH_UI_Box
#End Region

#Region " Constructors "
        Public Sub New(ByVal nOwner As EH_ImageSampler)
            If (nOwner Is Nothing) Then Call ASSERT_Util.ASSERT(New Guid("{DA498BBE-65FF-4672-A9EF-5526188A3626}"), "Attributes cannot be constructed with a null-reference")
            m_Owner = nOwner
            If (m_Owner.DisplayImage IsNot Nothing) Then
                m_boundingbox = New Rectangle(0, 0, m_Owner.DisplayImage.Width, m_Owner.DisplayImage.Height)
                ' For a 100×80 image the box grows by 6 on each side to 112×92.
                m_boundingbox.Inflate(6, 6)
            Else
                m_boundingbox = New Rectangle(0, 0, 150, 150)
            End If
            ' The content box only gets its 6-pixel inset on the first layout pass.
            m_contentbox = m_boundingbox
        End Sub
        Public Overrides Function Duplicate() As IEH_Attributes
            Dim Obj As New EH_ImageSamplerAttributes(m_Owner)
            ' The copy shares the same owner object and takes the base attribute state from this
            ' instance.
            Obj.CopyDefaultData(Me)
            Return Obj
        End Function
#End Region

#Region " Properties "
        Public Overrides Property Owner() As IEH_DefinitionObject
            Get
                Return m_Owner
            End Get
            Set(ByVal value As IEH_DefinitionObject)
                ' The owner must be an EH_ImageSampler because layout and rendering read its
                ' images, message level and interpolation flag.
                If (value Is Nothing OrElse TypeOf (value) IsNot EH_ImageSampler) Then Call ASSERT_Util.ASSERT(New Guid("{935DDE35-211A-4a81-AB83-FB11EA9586F1}"), "Owner property of EH_ImageSamplerAttributes cannot be a non-EH_ImageSampler object")
                m_Owner = CType(value, EH_ImageSampler)
            End Set
        End Property
        Public Overrides ReadOnly Property PathName() As String
            Get
                Return "ImageSampler"
            End Get
        End Property
#End Region

#Region " Methods "
        Public Overrides Function IsPickPoint(ByVal pt As System.Drawing.PointF) As Boolean
            ' Hit-testing covers the whole bounding box, frame margin included.
            Return m_boundingbox.Contains(pt)
        End Function
#End Region

#Region " Layout routines "
        Protected Overrides Sub Layout_Internal()
            m_boundingbox.Location = Me.Pivot()
            m_boundingbox = EH_Convert.ToRectangle(m_boundingbox)
            ' Example: a 40×100 box becomes 60×100, giving a 48×88 content box after the inset.
            If (m_boundingbox.Width < 60) Then m_boundingbox.Width = 60
            If (m_boundingbox.Height < 60) Then m_boundingbox.Height = 60
            m_contentbox = m_boundingbox
            m_contentbox.Inflate(-6, -6)
        End Sub
        Protected Overrides Sub ExpireLayout_Internal()
            r_graphbox = Nothing
        End Sub
#End Region

#Region " Render routines "
        Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
            If r_graphbox Is Nothing Then
                ' The error palette is used when the owner reports an error or holds no image.
                If (m_Owner.RuntimeMessageLevel = EH_RuntimeMessageLevel.Error OrElse m_Owner.Image Is Nothing) Then
                    r_graphbox = New EH_UI_Box(m_boundingbox, EH_Box_Palette.Error, 30, 5)
                Else
                    r_graphbox = New EH_UI_Box(m_boundingbox, EH_Box_Palette.Black, 30, 5)
                End If
                r_graphbox.AddInputGrip(InputGrip.Y)
                r_graphbox.AddOutputGrip(Me.OutputGrip.Y)
            End If
        End Sub
        Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
            ' Wires to sources are drawn only on the First channel and only when at least one
            ' source exists.
            If iChannel = EH_CanvasChannel.First AndAlso m_Owner.SourceCount > 0 Then
                RenderConnections(iCanvas.Painter, m_Owner.Sources)
            End If
            If (iChannel = EH_CanvasChannel.Objects) Then
                If r_graphbox Is Nothing Then
                    Call ASSERT_Util.ASSERT(New Guid("{ED17078E-6A3A-4a26-A46C-D751D0C7000E}"), "ImageBox is null") : Return
                End If
                r_graphbox.RenderToDevice(iCanvas.Graphics, Selected, False)

                '' Render background
                Dim box As Rectangle = r_graphbox.Box
                box.Inflate(-6, -6)
                ' The box centre anchors the checker texture, and the inverse zoom scale keeps its
                ' tiles a fixed size on screen at any zoom.
                Dim mx As Integer = Convert.ToInt32(0.5 * (box.Left + box.Right))
                Dim cy As Integer = Convert.ToInt32(0.5 * (box.Top + box.Bottom))
                Dim tb As New TextureBrush(My.Resources.Resources.Alpha_Background, WrapMode.Tile)
                tb.TranslateTransform(mx, cy)
                tb.ScaleTransform(iCanvas.Viewport.ZoomInverse, iCanvas.Viewport.ZoomInverse)
                iCanvas.Graphics.FillRectangle(tb, box)
                tb.Dispose()
                ' The clip keeps the image, icon and shadow inside the inset box.
                iCanvas.Graphics.SetClip(box)

                If (m_Owner.Image Is Nothing) Then
                    ' Render error
                    Dim ex As Integer = Convert.ToInt32(0.5 * (box.Left + box.Right))
                    Dim ey As Integer = Convert.ToInt32(0.5 * (box.Top + box.Bottom))
                    EH_GraphicsUtil.RenderUnscaledIcon(iCanvas.Graphics, My.Resources.Resources.Error_40x40, ex, ey)
                Else
                    ' The destination grows by one pixel per side and the source starts at -0.5,
                    ' lining sampled pixel centres up with the box edges.
                    Dim drc As RectangleF = box
                    drc.Inflate(1, 1)

                    ' Bicubic gives a smooth preview; nearest-neighbour shows each source pixel as
                    ' a sharp block.
                    If m_Owner.Interpolate Then
                        iCanvas.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                    Else
                        iCanvas.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
                    End If
                    Dim bmp As Bitmap = m_Owner.DisplayImage
                    iCanvas.Graphics.DrawImage(bmp, drc, New RectangleF(-0.5F, -0.5F, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
                End If

                ' Render edge
                EH_GraphicsUtil.RectangleShadow(iCanvas.Graphics, box, 15, 50)
                ' The clip is cleared first so the black outline on the box edge is drawn in full.
                iCanvas.Graphics.ResetClip()
                iCanvas.Graphics.DrawRectangle(Pens.Black, box)
            End If ' Render objects

        End Sub
#End Region
    End Class


End Namespace
