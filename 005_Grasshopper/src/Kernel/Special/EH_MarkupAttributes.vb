' Draws and hit-tests a freehand sketch on the canvas. The owning EH_Markup holds the strokes as
' polylines in Marks. These attributes keep the stroke width, colour, dash pattern and vertex
' display, and turn the marks into a cached GraphicsPath used for rendering and box picking.
' GenerateUIData builds that path during rendering and ExpireLayout_Internal discards it, so box
' picking finds no path until the object is rendered again after an expiry. UpdateUIData derives
' the integer bounding box and pivot that rendering uses for its visibility test. Write and Read
' keep the style settings in a SketchProperties chunk beside the base data.
Imports System

Imports RMA.OpenNURBS
Imports RMA.OpenNURBS.Collections

Imports Grasshopper.GUI
Imports Grasshopper.Plugin

Namespace Grasshopper.Kernel.Special
    Public Class EH_MarkupAttributes
        Inherits EH_Attributes

#Region " Members "

        ''' <summary>
        ''' Held as the concrete markup type so that Marks and Boundingbox can be read; the Owner
        ''' setter casts incoming values to it.
        ''' </summary>
        Protected m_Owner As EH_Markup
        Protected m_DrawVertices As Boolean = False
        ''' <summary>
        ''' Stroke width in canvas units. It also sets the point-pick tolerance, the selection halo
        ''' width and how far box-pick bounds are inflated.
        ''' </summary>
        Protected m_Width As Single = 3.0F
        Protected m_Pattern As EH_MarkupDashPattern = EH_MarkupDashPattern.Solid
        Protected m_Color As Color = Color.Black
        ''' <summary>
        ''' Cached outline of all marks; Nothing means GenerateUIData must rebuild it.
        ''' </summary>
        Protected m_Path As Drawing2D.GraphicsPath

        ''' <summary>
        ''' The numeric values match the integers Write stores and Read accepts, and the indices
        ''' SetDashPattern takes.
        ''' </summary>
        Public Enum EH_MarkupDashPattern
            Solid = 0
            Dot = 1
            Dash = 2
            DashDot = 3
            DoubleDash = 4
        End Enum

#End Region

#Region " Constructors "

        Public Sub New(ByVal nOwner As EH_Markup)
            MyBase.New()
            If nOwner Is Nothing Then ASSERT_Util.ASSERT(New Guid("{7D09E950-312A-420f-AFF0-F43E0A17DEF3}"), "Attributes cannot be constructed with a null-reference")
            m_Owner = nOwner
        End Sub
        ''' <summary>
        ''' The copy shares the same owner. Its path cache starts empty, so the copy rebuilds it on
        ''' its first render.
        ''' </summary>
        Public Overrides Function Duplicate() As IEH_Attributes
            Dim dup As New EH_MarkupAttributes(m_Owner)
            dup.CopyDefaultData(Me)
            dup.m_Width = Me.m_Width
            dup.m_Color = Me.m_Color
            dup.m_Pattern = Me.m_Pattern
            dup.DrawVertices = Me.m_DrawVertices
            Return dup
        End Function

#End Region

#Region " IEH_Attributes "

        Public Overrides ReadOnly Property HasInputGrip() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property HasOutputGrip() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Property Owner() As IEH_DefinitionObject
            Get
                Return m_Owner
            End Get
            Set(ByVal value As IEH_DefinitionObject)
                If value Is Nothing OrElse Not TypeOf value Is EH_Markup Then ASSERT_Util.ASSERT(New Guid("{B069016A-CABA-497f-9DE2-BF518920C639}"), "EH_MarkupAttribues cannot be linked to a non-markup object")
                m_Owner = DirectCast(value, EH_Markup)
            End Set
        End Property

        Public Overrides ReadOnly Property PathName() As String
            Get
                Return "Sketch"
            End Get
        End Property
        ''' <summary>
        ''' Measures from the point to the closest point of each polyline. The tolerance is the
        ''' larger of 6 and half the width, so a 20-wide stroke picks within 10 units and a 3-wide
        ''' stroke within 6.
        ''' </summary>
        Public Overloads Overrides Function IsPickPoint(ByVal pt As System.Drawing.PointF) As Boolean
            Dim opt As New On3dPoint(pt.X, pt.Y, 0.0#)
            For Each mark As OnPolyline In m_Owner.Marks
                Dim ptClose As On3dPoint = mark.ClosestPointTo(opt)
                If ptClose.DistanceTo(opt) < System.Math.Max(6.0F, 0.5F * m_Width) Then Return True
            Next

            Return False
        End Function

        Public Overrides ReadOnly Property TooltipEnabled() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Crossing needs any overlap with the widened stroke, and Window needs the whole inflated
        ''' bounds inside the box. Any other mode yields Nothing, which this Boolean function
        ''' returns as False.
        ''' </summary>
        Public Overloads Overrides Function IsPickPoint(ByVal box As System.Drawing.RectangleF, ByVal bCrossingBox As EH_PickBox) As Boolean
            Select Case bCrossingBox
                Case EH_PickBox.Crossing : Return BoxRelation_Crossing(box)
                Case EH_PickBox.Window : Return BoxRelation_Window(box)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Checks if the picking box encloses the doPath object's bounds.
        ''' </summary>
        Protected Function BoxRelation_Window(ByVal box As System.Drawing.RectangleF) As Boolean
            If m_Path Is Nothing Then Return False
            Dim r As RectangleF = m_Path.GetBounds()
            ' The path holds only centre lines, so the bounds are grown by half the stroke width;
            ' for width 3 each side grows by 1.5.
            r.Inflate(0.5F * Me.Width, 0.5F * Me.Width)
            Return box.Contains(r)
        End Function
        ''' <summary>
        ''' The picking box must contain part of the doPath object's outline.
        ''' </summary>
        Protected Function BoxRelation_Crossing(ByVal box As System.Drawing.RectangleF) As Boolean
            If m_Path Is Nothing Then Return False
            Dim r As RectangleF = m_Path.GetBounds()
            r.Inflate(0.5F * Me.Width, 0.5F * Me.Width)

            ' A cheap bounds rejection runs before the costlier region test.
            If Not box.IntersectsWith(r) Then Return False

            ' The clone keeps Widen from altering the cached path used for drawing. The selection
            ' pen is width + 6, so the hit area matches the drawn halo.
            Dim path As Drawing2D.GraphicsPath = DirectCast(m_Path.Clone, Drawing2D.GraphicsPath)
            Dim selPen As Drawing.Pen = Pen_Selected
            path.Widen(selPen)
            selPen.Dispose()
            Dim rgn As New Region(path)
            rgn.Intersect(box)

            ' Region.IsEmpty needs a Graphics as its coordinate context, which the active canvas
            ' supplies.
            Dim b As Boolean = Not rgn.IsEmpty(EH_InstanceServer.ActiveCanvas.Graphics)
            path.Dispose()
            rgn.Dispose()
            Return b
        End Function

        ''' <summary>
        ''' Clearing the path makes the next render rebuild it from the current marks.
        ''' </summary>
        Protected Overloads Overrides Sub ExpireLayout_Internal()
            If Not m_Path Is Nothing Then m_Path.Dispose()
            m_Path = Nothing
        End Sub

        ''' <summary>
        ''' Rounds the owner's bounds to integers with CInt. With no bounds, the old box and pivot
        ''' stay. For example, min (10.6, 4.2) and max (50.2, 30.9) give left 11, top 4, right 50,
        ''' bottom 31, so the box is 39 by 27 with pivot (11, 4).
        ''' </summary>
        Public Sub UpdateUIData()
            Dim bbox As OnBoundingBox = m_Owner.Boundingbox
            If bbox Is Nothing Then Return
            m_boundingbox = Rectangle.FromLTRB(CInt(bbox.Min.x), CInt(bbox.Min.y), CInt(bbox.Max.x), CInt(bbox.Max.y))
            m_pivot = m_boundingbox.Location
        End Sub

        Protected Sub GenerateUIData()
            ' Returns early when a path is cached, so changed marks only show after
            ' ExpireLayout_Internal has cleared it.
            If Not m_Path Is Nothing Then Return
            m_Path = New Drawing2D.GraphicsPath()

            For Each pline As OnPolyline In m_Owner.Marks
                EH_PolylineReductor.AppendCurveToPath(m_Path, pline)
            Next
        End Sub
        Protected Overloads Overrides Sub Render_Internal(ByVal iCanvas As Canvas.EH_Canvas, ByVal iChannel As Canvas.EH_CanvasChannel)
            ' Sketches draw only in the Objects channel; passes for other channels do nothing.
            If iChannel <> Canvas.EH_CanvasChannel.Objects Then Return

            ' The path is built before the visibility check, so it exists for box picking even
            ' when the sketch is off-screen.
            GenerateUIData()

            ' Padding the box by the width plus 10 allows for stroke thickness and the selection
            ' halo near the view edge.
            If Not iCanvas.Viewport.IsVisible(m_boundingbox, m_Width + 10.0F) Then Return

            'draw points
            If m_DrawVertices Then
                iCanvas.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                Dim vBrush As New SolidBrush(Color.FromArgb(100, 0, 0, 0))
                For Each Pline As OnPolyline In m_Owner.Marks
                    For i As Integer = 0 To 0 + (Pline.Count - 1)
                        iCanvas.Graphics.FillEllipse(vBrush, New Rectangle(CInt(Pline.Item(i).x), CInt(Pline.Item(i).y), 10, 10))
                    Next
                Next
                vBrush.Dispose()
                iCanvas.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                Return
            End If

            ' The halo is drawn first so the stroke lies on top of it.
            If Selected Then
                Dim selPen As Drawing.Pen = Pen_Selected
                iCanvas.Graphics.DrawPath(selPen, m_Path)
                selPen.Dispose()
            End If

            Dim p As System.Drawing.Pen = Pen_Enabled(iCanvas)
            iCanvas.Graphics.DrawPath(p, m_Path)
            p.Dispose()
        End Sub

#End Region

#Region " Properties and colours "

        ''' <summary>
        ''' A new pen is built on every call and the caller must dispose it. It is semi-transparent
        ''' yellow with width + 6, which is 9 for the default width of 3.
        ''' </summary>
        Public ReadOnly Property Pen_Selected() As Drawing.Pen
            Get
                Dim p As New Drawing.Pen(Color.FromArgb(200, 255, 255, 0), m_Width + 6.0F)
                p.EndCap = Drawing2D.LineCap.Round
                p.StartCap = Drawing2D.LineCap.Round
                p.LineJoin = Drawing2D.LineJoin.Round
                p.MiterLimit = 2.0F
                Return p
            End Get
        End Property
        ''' <summary>
        ''' As the default property, attributes(canvas) also returns this pen. Each call creates a
        ''' pen the caller disposes, with dashes chosen from the canvas zoom.
        ''' </summary>
        Default Public ReadOnly Property Pen_Enabled(ByVal iCanvas As Canvas.EH_Canvas) As System.Drawing.Pen
            Get
                Dim p As New Drawing.Pen(m_Color, m_Width)
                p.LineJoin = Drawing2D.LineJoin.Round
                p.StartCap = Drawing2D.LineCap.Round
                p.EndCap = Drawing2D.LineCap.Round
                p.MiterLimit = 2.0F
                EH_MarkupAttributes.AssignDashProperties(p, m_Pattern, iCanvas)
                Return p
            End Get
        End Property
        Public ReadOnly Property Pen_Disabled(ByVal iCanvas As Canvas.EH_Canvas) As System.Drawing.Pen
            Get
                Dim p As New Drawing.Pen(Color.FromArgb(100, 0, 0, 0), m_Width)
                p.LineJoin = Drawing2D.LineJoin.Round
                p.StartCap = Drawing2D.LineCap.Round
                p.EndCap = Drawing2D.LineCap.Round
                p.MiterLimit = 2.0F
                Return p
            End Get
        End Property

        ''' <summary>
        ''' GDI+ dash entries are multiples of the pen width. Below 0.9 screen pixels (zoom × width)
        ''' the pen draws solid: a width-3 pen at zoom 0.25 gives 0.75 and is solid, while at zoom
        ''' 0.5 it gives 1.5 and is dashed.
        ''' </summary>
        Public Shared Sub AssignDashProperties(ByVal iPen As System.Drawing.Pen, ByVal iPattern As EH_MarkupDashPattern, ByVal iCanvas As Canvas.EH_Canvas)
            If iCanvas.Viewport.Zoom * iPen.Width < 0.9! Then
                iPen.DashStyle = Drawing2D.DashStyle.Solid
            Else
                Select Case iPattern
                    Case EH_MarkupDashPattern.Dot : iPen.DashPattern = New Single() {1.0F, 1.0F}
                    Case EH_MarkupDashPattern.Dash : iPen.DashPattern = New Single() {2.0F, 1.5F}
                    Case EH_MarkupDashPattern.DashDot : iPen.DashPattern = New Single() {2.0F, 1.0F, 1.0F, 1.0F}
                    Case EH_MarkupDashPattern.DoubleDash : iPen.DashPattern = New Single() {2.0F, 1.0F, 2.0F, 4.0F}
                    Case EH_MarkupDashPattern.Solid : iPen.DashStyle = Drawing2D.DashStyle.Solid
                End Select
            End If
        End Sub

        ''' <summary>
        ''' The cached path holds only centre lines, so a new width takes effect on the next draw
        ''' without rebuilding the path.
        ''' </summary>
        Public Property Width() As Single
            Get
                Return m_Width
            End Get
            Set(ByVal value As Single)
                m_Width = value
            End Set
        End Property
        Public Property Colour() As System.Drawing.Color
            Get
                Return m_Color
            End Get
            Set(ByVal value As System.Drawing.Color)
                m_Color = value
            End Set
        End Property

        Public Property DashPattern() As EH_MarkupDashPattern
            Get
                Return m_Pattern
            End Get
            Set(ByVal value As EH_MarkupDashPattern)
                m_Pattern = value
            End Set
        End Property
        ''' <summary>
        ''' Maps a list index to a pattern; any index outside 1 to 4 falls back to Solid.
        ''' </summary>
        Public Sub SetDashPattern(ByVal iPatternIndex As Integer)
            Select Case iPatternIndex
                Case 1 : m_Pattern = EH_MarkupDashPattern.Dot
                Case 2 : m_Pattern = EH_MarkupDashPattern.Dash
                Case 3 : m_Pattern = EH_MarkupDashPattern.DashDot
                Case 4 : m_Pattern = EH_MarkupDashPattern.DoubleDash
                Case Else : m_Pattern = EH_MarkupDashPattern.Solid
            End Select
        End Sub

        Public Property DrawVertices() As Boolean
            Get
                Return m_DrawVertices
            End Get
            Set(ByVal value As Boolean)
                m_DrawVertices = value
            End Set
        End Property

#End Region

#Region " IO I/O "

        ''' <summary>
        ''' The result is the base write's success. The pattern is stored as its integer value, 0 to
        ''' 4.
        ''' </summary>
        Public Overloads Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            Dim bSuccess As Boolean = MyBase.Write(writer)
            Dim cSketch As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("SketchProperties")
            cSketch.SetSingle("Width", m_Width)
            cSketch.SetDrawingColor("Color", m_Color)
            Select Case m_Pattern
                Case EH_MarkupDashPattern.Solid : cSketch.SetInt32("Pattern", 0)
                Case EH_MarkupDashPattern.Dot : cSketch.SetInt32("Pattern", 1)
                Case EH_MarkupDashPattern.Dash : cSketch.SetInt32("Pattern", 2)
                Case EH_MarkupDashPattern.DashDot : cSketch.SetInt32("Pattern", 3)
                Case EH_MarkupDashPattern.DoubleDash : cSketch.SetInt32("Pattern", 4)
            End Select

            Return bSuccess
        End Function
        Public Overloads Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            If Not MyBase.Read(reader) Then Return False
            Dim cSketch As GH_IO.Serialization.GH_IReader = reader.FindChunk("SketchProperties")
            ' A missing chunk fails the whole read even though the base data has already been
            ' read.
            If cSketch Is Nothing Then
                reader.AddMessage("Sketch properties chunk is missing, archive is corrupt.", GH_IO.Serialization.GH_Message_Type.error)
                Return False
            End If

            m_Width = cSketch.GetSingle("Width")
            m_Color = cSketch.GetDrawingColor("Color")

            ' An integer outside 0 to 4 leaves the current pattern unchanged.
            Dim iPattern As Integer = cSketch.GetInt32("Pattern")
            Select Case iPattern
                Case 0 : m_Pattern = EH_MarkupDashPattern.Solid
                Case 1 : m_Pattern = EH_MarkupDashPattern.Dot
                Case 2 : m_Pattern = EH_MarkupDashPattern.Dash
                Case 3 : m_Pattern = EH_MarkupDashPattern.DashDot
                Case 4 : m_Pattern = EH_MarkupDashPattern.DoubleDash
            End Select
            Return True
        End Function

#End Region

    End Class
End Namespace
