' Implements a canvas sketch: a document object that owns freehand polyline strokes, and an
' attributes class that lays them out, hit-tests, draws and stores their shared width, colour and
' dash pattern. Layout moves the strokes so their bounding-box minimum sits on the pivot, which
' makes dragging the pivot move the strokes. ExpireLayout drops the cached GraphicsPath, and
' PrepareForRender rebuilds it, so hit-testing and drawing only work once a render pass has run.
' Menu actions edit either the strokes or the properties, then call UpdateAttributeData,
' ExpireLayout and a canvas redraw, in that order. Strokes are archived as 2D vertices in one
' chunk per stroke; the display settings go in a separate SketchProperties chunk.
Imports System.Drawing.Drawing2D

Imports GH_IO.Serialization
Imports GH_IO.Types

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Special
    ''' <summary>
    ''' Canvas attributes for a sketch: no grips, a bounding rectangle derived from the owner's
    ''' strokes, and a cached path built from those strokes for picking and drawing.
    ''' </summary>
    Public Class GH_MarkupAttributes
        Inherits GH_Attributes(Of GH_Markup)

        ''' <summary>
        ''' Properties starts from SetDefault and is never left unset, so Width and Colour are
        ''' usable from construction on.
        ''' </summary>
        Public Sub New(ByVal owner As GH_Markup)
            MyBase.New(owner)

            Dim props As GH_MarkupProperties = Nothing
            props.SetDefault()
            Me.Properties = props
        End Sub

        ''' <summary>
        ''' A sketch has no inputs or outputs, so neither grip exists and no tooltip or message
        ''' balloon is shown.
        ''' </summary>
        Public Overrides ReadOnly Property HasInputGrip As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property HasOutputGrip As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property PathName As String
            Get
                Return "Sketch"
            End Get
        End Property
        Public Overrides ReadOnly Property TooltipEnabled As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
            Get
                Return False
            End Get
        End Property

        Public Property Properties() As GH_MarkupProperties
        ''' <summary>
        ''' Codes 1 to 4 select Dot, Dash, DashDot and DoubleDash; 0 and every other value fall back
        ''' to Solid. The local copy is assigned back at the end, which is how the change reaches
        ''' the stored Properties.
        ''' </summary>
        Public Sub SetDashPattern(ByVal pattern As Integer)
            Dim props As GH_MarkupProperties = Properties
            Select Case pattern
                Case 1
                    props.Pattern = GH_MarkupDashPattern.Dot
                Case 2
                    props.Pattern = GH_MarkupDashPattern.Dash
                Case 3
                    props.Pattern = GH_MarkupDashPattern.DashDot
                Case 4
                    props.Pattern = GH_MarkupDashPattern.DoubleDash
                Case Else
                    props.Pattern = GH_MarkupDashPattern.Solid
            End Select
            Properties = props
        End Sub

        ''' <summary>
        ''' A rectangle inflated by 5 units rejects far points cheaply, then each stroke is tested
        ''' by its closest-point distance. The tolerance is half the line width but never under 6:
        ''' width 20 gives 10, width 4 gives 6. The first stroke within tolerance ends the search.
        ''' </summary>
        Public Overrides Function IsPickRegion(ByVal pt As PointF) As Boolean
            Dim pickBox As RectangleF = Me.Bounds
            pickBox.Inflate(5, 5)

            If (pickBox.Contains(pt)) Then

                Dim target As Rhino.Geometry.Point3d = New Point3d(CDbl(pt.X), CDbl(pt.Y), 0)
                Dim tol As Single = Math.Max(6.0F, 0.5F * Me.Properties.Width)

                For Each mark As Rhino.Geometry.Polyline In Owner.Marks
                    Dim t As Double = mark.ClosestParameter(target)
                    If (mark.PointAt(t).DistanceTo(target) < tol) Then Return True
                Next
            End If

            Return False
        End Function
        ''' <summary>
        ''' Window and Crossing are the only box-selection modes handled; any other mode never
        ''' selects a sketch.
        ''' </summary>
        Public Overrides Function IsPickRegion(ByVal rec As RectangleF, ByVal method As GH_PickBox) As Boolean
            Select Case method
                Case GH_PickBox.Window
                    Return BoxRelation_Window(rec)
                Case GH_PickBox.Crossing
                    Return BoxRelation_Crossing(rec)
            End Select
            Return False
        End Function
        ''' <summary>
        ''' Window selection needs the whole stroke extent, grown by half the pen width, to lie
        ''' inside the box. It returns False while the path cache is empty, for example after
        ''' ExpireLayout and before the next render.
        ''' </summary>
        Protected Function BoxRelation_Window(ByVal box As RectangleF) As Boolean
            If m_path Is Nothing Then Return False
            Dim pathBounds As RectangleF = m_path.GetBounds
            pathBounds.Inflate(0.5F * Properties.Width, 0.5F * Properties.Width)

            Return box.Contains(pathBounds)
        End Function
        ''' <summary>
        ''' Crossing first rejects boxes that miss the widened bounds. Otherwise it outlines a clone
        ''' of the cached path with the selection pen, which is 6 units wider than the stroke, so
        ''' touching the visible highlight counts as a hit. The clone is needed because Widen
        ''' rewrites the path it is called on. A Graphics from the active canvas is needed to ask
        ''' whether the clipped region is empty.
        ''' </summary>
        Protected Function BoxRelation_Crossing(ByVal box As RectangleF) As Boolean
            If m_path Is Nothing Then Return False
            Dim pathBounds As RectangleF = m_path.GetBounds
            pathBounds.Inflate(0.5F * Properties.Width, 0.5F * Properties.Width)

            If box.IntersectsWith(pathBounds) = False Then Return False

            Dim path As GraphicsPath = DirectCast(m_path.Clone(), GraphicsPath)
            Dim widenPen As Pen = Me.Pen_Selected
            path.Widen(widenPen)
            widenPen.Dispose()

            Dim r As Region = New Region(path)
            r.Intersect(box)

            Dim g As Graphics = Grasshopper.Instances.ActiveCanvas.GetGraphicsObject(True)
            Dim rc As Boolean = (Not r.IsEmpty(g))
            g.Dispose()

            path.Dispose()
            r.Dispose()

            Return rc
        End Function

        ''' <summary>
        ''' A left double-click opens the same modal attributes dialog as the context menu. Other
        ''' buttons are ignored so the canvas can handle them.
        ''' </summary>
        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
            If (e.Button = MouseButtons.Left) Then
                Owner.Menu_AttributesClicked(Nothing, Nothing)
                Return Grasshopper.GUI.Canvas.GH_ObjectResponse.Handled
            End If

            Return Grasshopper.GUI.Canvas.GH_ObjectResponse.Ignore
        End Function

        ''' <summary>
        ''' The cached path is disposed here because Layout moves the strokes and the old path would
        ''' no longer match them. PrepareForRender rebuilds it.
        ''' </summary>
        Public Overrides Sub ExpireLayout()
            MyBase.ExpireLayout()

            If (Not m_path Is Nothing) Then
                m_path.Dispose()
                m_path = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The strokes are moved so the minimum of their box equals the pivot. Example: pivot
        ''' (100,50) with box (20,30)-(80,70) shifts every vertex by (80,20), giving bounds at
        ''' (100,50) of size 60 by 40. An invalid box, as with no strokes, leaves a 1 by 1 rectangle
        ''' at the pivot.
        ''' </summary>
        Protected Overrides Sub Layout()
            Dim bBox As BoundingBox = Owner.Marks.BoundingBox

            If (bBox.IsValid = False) Then
                MyBase.Bounds = New RectangleF(Me.Pivot, New System.Drawing.Size(1, 1))
                Return
            End If

            Dim dx As Double = Me.Pivot.X - bBox.Min.X
            Dim dy As Double = Me.Pivot.Y - bBox.Min.Y

            Dim xForm As Transform = Transform.Translation(dx, dy, 0)
            Owner.Marks.Transform(xForm)

            MyBase.Bounds = New RectangleF(Me.Pivot.X, Me.Pivot.Y, Convert.ToSingle(bBox.Max.X - bBox.Min.X), Convert.ToSingle(bBox.Max.Y - bBox.Min.Y))
        End Sub
        ''' <summary>
        ''' Does the reverse of Layout: the pivot is taken from the strokes' current box, so the
        ''' next Layout moves them at most by rounding. Example: a box minimum of (12.4,7.6) rounds
        ''' to pivot (12,8), and Layout then shifts the strokes by (-0.4,0.4). Invalid boxes leave
        ''' the bounds and pivot unchanged.
        ''' </summary>
        Public Sub UpdateUIData()
            Dim bBox As BoundingBox = Owner.Marks.BoundingBox

            If (bBox.IsValid = True) Then
                MyBase.Bounds = Rectangle.FromLTRB(Convert.ToInt32(bBox.Min.X), Convert.ToInt32(bBox.Min.Y), Convert.ToInt32(bBox.Max.X), Convert.ToInt32(bBox.Max.Y))
                MyBase.Pivot = MyBase.Bounds.Location
            End If
        End Sub

        ''' <summary>
        ''' Nothing means the cache is stale; it is owned here and disposed in ExpireLayout.
        ''' </summary>
        Private m_path As GraphicsPath
        Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
            If (m_path Is Nothing) Then m_path = Owner.Marks.ToGraphicsPath
        End Sub
        ''' <summary>
        ''' Strokes only draw on the Objects channel, and viewport culling uses a margin of width
        ''' plus 10 so thick or highlighted strokes near the edge still draw. A selected sketch gets
        ''' the wide yellow pen drawn first, so the normal stroke sits on top of it as a halo.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
            If (Not channel = GH_CanvasChannel.Objects) Then Return
            If (m_path Is Nothing) Then Return

            Dim va As GH_Viewport = canvas.Viewport
            Dim draw As Boolean = va.IsVisible(Me.Bounds, Properties.Width + 10)
            If (draw = False) Then Return

            If (Me.Selected) Then
                Dim p As Pen = Me.Pen_Selected
                graphics.DrawPath(p, m_path)
                p.Dispose()
            End If

            Dim drawPen As Pen = Me.Pen_Enabled(canvas)
            graphics.DrawPath(drawPen, m_path)
            drawPen.Dispose()
        End Sub

        ''' <summary>
        ''' A new pen is made on every call, so each caller must dispose it. It is 6 units wider
        ''' than the stroke, which leaves 3 units of highlight on each side, and it is
        ''' semi-transparent yellow with round caps and joins.
        ''' </summary>
        Public ReadOnly Property Pen_Selected() As Pen
            Get
                Return New Pen(Color.FromArgb(200, 255, 255, 0), Properties.Width + 6) With {.EndCap = Drawing2D.LineCap.Round, .StartCap = Drawing2D.LineCap.Round, .LineJoin = Drawing2D.LineJoin.Round, .MiterLimit = 2}
            End Get
        End Property
        ''' <summary>
        ''' A new pen is made on every call and the caller disposes it; its dash pattern depends on
        ''' the canvas zoom.
        ''' </summary>
        Default Public ReadOnly Property Pen_Enabled(ByVal iCanvas As GH_Canvas) As Pen
            Get
                Dim rc As Pen = New Pen(Properties.Colour, Properties.Width) With {.LineJoin = Drawing2D.LineJoin.Round, .StartCap = Drawing2D.LineCap.Round, .EndCap = Drawing2D.LineCap.Round, .MiterLimit = 2.0#}
                AssignDashProperties(rc, Properties.Pattern, iCanvas)
                Return rc
            End Get
        End Property
        Public ReadOnly Property Pen_Disabled(ByVal iCanvas As GH_Canvas) As Pen
            Get
                Return New Pen(Color.FromArgb(100, 0, 0, 0), Properties.Width) With {.LineJoin = Drawing2D.LineJoin.Round, .StartCap = Drawing2D.LineCap.Round, .EndCap = Drawing2D.LineCap.Round, .MiterLimit = 2.0#}
            End Get
        End Property

        ''' <summary>
        ''' Forwards the viewport zoom so the dash decision is based on on-screen width.
        ''' </summary>
        Public Overloads Shared Sub AssignDashProperties(ByVal iPen As Pen, ByVal iPattern As GH_MarkupDashPattern, ByVal iCanvas As GH_Canvas)
            AssignDashProperties(iPen, iPattern, iCanvas.Viewport.Zoom)
        End Sub
        ''' <summary>
        ''' GDI+ dash lengths are multiples of pen width, so a Dash pen of width 4 draws 8 units on
        ''' and 6 off. When the width on screen (width times zoom) is below 0.9 pixels the pen stays
        ''' solid, since dashes would be sub-pixel: width 2 at zoom 0.4 gives 0.8 and is drawn
        ''' solid.
        ''' </summary>
        Public Overloads Shared Sub AssignDashProperties(ByVal iPen As Pen, ByVal iPattern As GH_MarkupDashPattern, ByVal zoom As Single)
            Dim lw As Single = iPen.Width * zoom
            If (lw < 0.9F) Then
                iPen.DashStyle = Drawing2D.DashStyle.Solid
                Return
            End If

            Select Case iPattern
                Case GH_MarkupDashPattern.Solid
                    iPen.DashStyle = Drawing2D.DashStyle.Solid
                Case GH_MarkupDashPattern.Dot
                    iPen.DashPattern = New Single() {1, 1}
                Case GH_MarkupDashPattern.Dash
                    iPen.DashPattern = New Single() {2, 1.5F}
                Case GH_MarkupDashPattern.DashDot
                    iPen.DashPattern = New Single() {2, 1, 1, 1}
                Case GH_MarkupDashPattern.DoubleDash
                    iPen.DashPattern = New Single() {2, 1, 2, 4}
            End Select
        End Sub

        ''' <summary>
        ''' The base attributes are written first, then a SketchProperties chunk with width, colour
        ''' and a pattern code. The codes 0 to 4 match SetDashPattern and Read. The base result is
        ''' returned as is.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            Dim rc As Boolean = MyBase.Write(writer)

            Dim chunk As GH_IWriter = writer.CreateChunk("SketchProperties")
            chunk.SetSingle("Width", Properties.Width)
            chunk.SetDrawingColor("Color", Properties.Colour)

            Select Case Properties.Pattern
                Case GH_MarkupDashPattern.Solid
                    chunk.SetInt32("Pattern", 0)
                Case GH_MarkupDashPattern.Dot
                    chunk.SetInt32("Pattern", 1)
                Case GH_MarkupDashPattern.Dash
                    chunk.SetInt32("Pattern", 2)
                Case GH_MarkupDashPattern.DashDot
                    chunk.SetInt32("Pattern", 3)
                Case GH_MarkupDashPattern.DoubleDash
                    chunk.SetInt32("Pattern", 4)
            End Select

            Return rc
        End Function
        ''' <summary>
        ''' A missing SketchProperties chunk is logged as an error and fails the read. A pattern
        ''' code outside 0 to 4 leaves the previous pattern in place, whereas SetDashPattern would
        ''' fall back to Solid.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            If (MyBase.Read(reader) = False) Then Return False

            Dim chunk As GH_IReader = reader.FindChunk("SketchProperties")
            If (chunk Is Nothing) Then
                reader.AddMessage("Sketch properties chunk is missing, archive is corrupt.", GH_Message_Type.error)
                Return False
            End If

            Dim props As GH_MarkupProperties = Me.Properties

            props.Width = chunk.GetSingle("Width")
            props.Colour = chunk.GetDrawingColor("Color")

            Select Case chunk.GetInt32("Pattern")
                Case 0
                    props.Pattern = GH_MarkupDashPattern.Solid
                Case 1
                    props.Pattern = GH_MarkupDashPattern.Dot
                Case 2
                    props.Pattern = GH_MarkupDashPattern.Dash
                Case 3
                    props.Pattern = GH_MarkupDashPattern.DashDot
                Case 4
                    props.Pattern = GH_MarkupDashPattern.DoubleDash
            End Select

            Me.Properties = props
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A canvas object holding freehand strokes with no inputs or outputs. Its menu offers a style
    ''' dialog, a Rhino round trip, a simplify slider and a colour picker.
    ''' </summary>
    Public Class GH_Markup
        Inherits GH_DocumentObject

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Sketch", "Sketch", "A series of doodles", "Params", "Util"))
        End Sub

        Public Overrides Sub CreateAttributes()
            Me.m_attributes = New GH_MarkupAttributes(Me)
        End Sub
        ''' <summary>
        ''' The collection is replaced as a whole in Read and, through its list, by the simplify
        ''' slider; the attributes always reach it through Marks.
        ''' </summary>
        Private m_marks As GH_MarkupCollection = New GH_MarkupCollection
        Public ReadOnly Property Marks() As GH_MarkupCollection
            Get
                Return m_marks
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{2844FEC5-142D-4381-BD5D-4CBCEF6D6FED}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_Markup_24x24
            End Get
        End Property

        ''' <summary>
        ''' Must run before Attributes.ExpireLayout after the strokes change, so the pivot matches
        ''' the new strokes and Layout does not move them away. It assumes the attributes are
        ''' GH_MarkupAttributes, as CreateAttributes makes them.
        ''' </summary>
        Public Sub UpdateAttributeData()
            DirectCast(Attributes, GH_MarkupAttributes).UpdateUIData()
        End Sub

        ''' <summary>
        ''' Builds the help page: a description of sketch objects and a remark on using Rhino curves
        ''' to draw them.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim helpFormat As Grasshopper.GUI.HTML.GH_HtmlFormatter = New Grasshopper.GUI.HTML.GH_HtmlFormatter(Me, "Sketch Object", "A sketch object is a collection of freehand strokes on the Canvas. You can only make a new Sketch object through the Main window menu or the Canvas toolbar. All the strokes in one Sketch object share their display properties (line width, colour and pattern). <BR> <BR> " + System.Environment.NewLine + "You can change these properties while you draw the sketch, or you can modify Sketch attributes after the fact through the menu or by double clicking a sketch object.")
            helpFormat.ContactURI = "https://discourse.teltera.com/"

            helpFormat.AddRemark("Sketch objects can translate themselves to and from Rhino curves. This allows you to use Rhino commands to draw sketch objects: <BR>" + System.Environment.NewLine + "1. make a new sketch in Grasshopper. <BR>" + System.Environment.NewLine + "2. send the sketch curves to Rhino. This gives you an indication of size and position. <BR>" + System.Environment.NewLine + "3. make some curves in Rhino and place them in the same general area as the sketch curves. <BR>" + System.Environment.NewLine + "4. load the Rhino curves. The curves in the Sketch object will be replaced. <BR>", Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.Black, Grasshopper.GUI.HTML.GH_HtmlFormatterPalette.White)
            Return helpFormat.HtmlFormat()
        End Function
        ''' <summary>
        ''' A new reduction manager is built from the current strokes each time the menu opens, so
        ''' slider levels always apply to the strokes as they were when the menu opened. The slider
        ''' runs from 0 to 30 and starts at 0. Escape, caught by TrackBar_KeyDown, reapplies level
        ''' 0.
        ''' </summary>
        Public Overrides Function AppendMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown) As Boolean
            Menu_AppendItem(menu, "Attributes", AddressOf Menu_AttributesClicked, GH_GraphicsUtil.CreateColourIcon(16, 16, Color.Black))
            Menu_AppendSeparator(menu)
            Menu_AppendItem(menu, "Send to Rhino", AddressOf Menu_SendToRhinoClicked)
            Menu_AppendItem(menu, "Load from Rhino", AddressOf Menu_LoadFromRhinoClicked)
            Menu_AppendSeparator(menu)

            Dim myTool As System.Windows.Forms.ToolStripMenuItem = Menu_AppendItem(menu, "Simplify")
            If (Me.m_ReductionManager IsNot Nothing) Then Me.m_ReductionManager = Nothing
            Me.m_ReductionManager = New GH_PolylineReductionSetManager(Me.Marks.m_list)

            Dim slider As System.Windows.Forms.TrackBar = New System.Windows.Forms.TrackBar()
            slider.SetRange(0, 30)
            slider.Value = 0
            slider.Width = Global_Proc.UiAdjust(200)
            slider.BackColor = System.Drawing.SystemColors.Window
            AddHandler slider.ValueChanged, AddressOf Me.TrackBar_ValueChanged
            Menu_AppendCustomItem(myTool.DropDown, slider, AddressOf Me.TrackBar_KeyDown, True, Global_Proc.UiAdjust(200), True)

            Menu_AppendColourPicker(Menu_AppendItem(menu, "Colour").DropDown, DirectCast(Attributes, GH_MarkupAttributes).Properties.Colour, AddressOf ColourPicker_ColourChanged)

            Menu_AppendSeparator(menu)
            Menu_AppendObjectHelp(menu)
            Return True
        End Function

        ''' <summary>
        ''' Autosave runs before the dialog opens. The dialog is modal and is loaded from the
        ''' current attributes; its Changed, Accepted and Denied events write, keep or undo the
        ''' edits.
        ''' </summary>
        Public Sub Menu_AttributesClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
            TriggerAutoSave()

            Dim df As GH_MarkupAttributesDialog = New GH_MarkupAttributesDialog
            df.ReadAttributes(DirectCast(Me.Attributes, GH_MarkupAttributes))
            AddHandler df.AttributesChanged, AddressOf Me.Menu_AttributesChanged
            AddHandler df.AttributesAccepted, AddressOf Me.Menu_AttributesAccepted
            AddHandler df.AttributesDenied, AddressOf Me.Menu_AttributesDenied
            GH_WindowsFormUtil.CenterFormOnCursor(df, True)
            df.ShowDialog(Instances.DocumentEditor)
        End Sub
        ''' <summary>
        ''' Each change is written straight into the attributes and redrawn, giving a live preview
        ''' while the dialog is open.
        ''' </summary>
        Private Sub Menu_AttributesChanged(ByVal sender As GH_MarkupAttributesDialog)
            sender.WriteAttributes(DirectCast(Me.Attributes, GH_MarkupAttributes))
            Instances.RedrawCanvas()
        End Sub
        ''' <summary>
        ''' Accepting keeps what Menu_AttributesChanged already wrote and only detaches the close
        ''' handlers.
        ''' </summary>
        Private Sub Menu_AttributesAccepted(ByVal sender As GH_MarkupAttributesDialog)
            RemoveHandler sender.AttributesDenied, AddressOf Me.Menu_AttributesDenied
            RemoveHandler sender.AttributesAccepted, AddressOf Me.Menu_AttributesAccepted
        End Sub
        ''' <summary>
        ''' Denying restores the earlier values through UndoAttributes, after detaching the
        ''' handlers.
        ''' </summary>
        Private Sub Menu_AttributesDenied(ByVal sender As GH_MarkupAttributesDialog)
            RemoveHandler sender.AttributesDenied, AddressOf Me.Menu_AttributesDenied
            RemoveHandler sender.AttributesAccepted, AddressOf Me.Menu_AttributesAccepted
            sender.UndoAttributes(DirectCast(Me.Attributes, GH_MarkupAttributes))
            Instances.RedrawCanvas()
        End Sub

        ''' <summary>
        ''' Canvas Y grows downward and Rhino Y grows upward, so each stroke is copied, mirrored
        ''' across the XZ plane, and scaled by 0.1. Example: canvas point (150,40) becomes (15,-4,0)
        ''' in Rhino. The copies leave the sketch's own strokes unchanged.
        ''' </summary>
        Private Sub Menu_SendToRhinoClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

            Dim mirror As Transform = Transform.Mirror(New Point3d(0, 0, 0), Vector3d.YAxis)
            Dim scale As Transform = Transform.Scale(Plane.WorldXY, 0.1, 0.1, 0.1)

            Dim att As ObjectAttributes = New ObjectAttributes
            att.LayerIndex = doc.Layers.CurrentLayerIndex

            For Each mark As Polyline In Me.m_marks
                Dim polyClone As Polyline = New Polyline(mark)
                polyClone.Transform(mirror)
                polyClone.Transform(scale)
                doc.Objects.AddPolyline(polyClone)
            Next

            doc.Views.Redraw()
        End Sub
        ''' <summary>
        ''' The user must pick at least one curve or edge, with no upper limit. An undo record is
        ''' taken before any change. The curves are duplicated so the Rhino objects stay untouched.
        ''' </summary>
        Private Sub Menu_LoadFromRhinoClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim go As Rhino.Input.Custom.GetObject = New Rhino.Input.Custom.GetObject()
            go.SetCommandPrompt("Curves to convert to Sketch strokes")
            go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve Or Rhino.DocObjects.ObjectType.EdgeFilter
            go.AcceptNothing(True)
            go.EnablePreSelect(False, True)

            If (go.GetMultiple(1, 0) = GetResult.Object) Then
                Dim myDoc As GH_Document = Me.OnPingDocument()
                If (Not (myDoc Is Nothing)) Then myDoc.UndoUtil.RecordGenericObjectEvent("Import Sketch", Me)

                Dim curves As List(Of Curve) = New List(Of Curve)
                For i As Integer = 0 To go.ObjectCount - 1
                    Dim dCurve As Curve = go.Object(i).Curve
                    If (Not dCurve Is Nothing) Then curves.Add(dCurve.DuplicateCurve())
                Next

                ' Undoes the send transform and flattens: a scale of 10 in X and Y with 0 in Z,
                ' then a Y flip. Example: (15,-4,3) becomes (150,-40,0) and then (150,40,0).
                Dim scale As Transform = Transform.Scale(Plane.WorldXY, 10.0, 10.0, 0.0)
                Dim flip As Transform = Transform.Mirror(New Point3d(0.0, 0.0, 0), Vector3d.YAxis)
                For Each crv As Curve In curves
                    crv.Transform(scale)
                    crv.Transform(flip)
                Next

                ' Existing strokes are replaced, not added to. Each curve is turned into a
                ' polyline with a maximum turning angle of pi/10 between segments.
                Marks.Clear()
                For Each crv As Curve In curves
                    Dim poly As PolylineCurve = crv.ToPolyline(0, 0, Math.PI / 10.0, 0.5, 0.0, 0.5, 0.5, 0.0, True)
                    Dim v As Polyline = Nothing
                    poly.TryGetPolyline(v)
                    m_marks.Add(v)
                Next

                Me.UpdateAttributeData()
                Me.Attributes.ExpireLayout()
                Instances.RedrawCanvas()
            End If
        End Sub

        ''' <summary>
        ''' Rebuilt every time the context menu opens; the slider and Escape handlers read from it.
        ''' </summary>
        Private m_ReductionManager As GH_PolylineReductionSetManager

        ''' <summary>
        ''' The slider's Tag marks that an undo record was already taken, so one drag records a
        ''' single undo event. Each value replaces the stroke list with that reduction level, and a
        ''' Nothing result leaves the strokes untouched.
        ''' </summary>
        Private Sub TrackBar_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim bar As TrackBar = CType(sender, TrackBar)
            Dim value As Integer = bar.Value

            If (bar.Tag Is Nothing) Then
                Dim myDoc As GH_Document = Me.OnPingDocument()
                If (Not (myDoc Is Nothing)) Then
                    myDoc.UndoUtil.RecordGenericObjectEvent("Smooth Sketch", Me)
                    bar.Tag = True
                End If
            End If

            Dim list As List(Of Polyline) = Me.m_ReductionManager.Reduction(value)
            If (list IsNot Nothing) Then
                Me.Marks.m_list = list
                ' The stored box is reset because the list was swapped directly instead of going
                ' through the collection's Add or Clear.
                Me.Marks.m_box = BoundingBox.Empty

                Me.UpdateAttributeData()
                Me.Attributes.ExpireLayout()
                Instances.RedrawCanvas()
            End If
        End Sub
        ''' <summary>
        ''' Cancel or Escape puts back reduction level 0, the slider's starting level, with the same
        ''' refresh order as a slider change; no new undo record is taken.
        ''' </summary>
        Private Sub TrackBar_KeyDown(ByVal sender As GH_MenuCustomControl, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Cancel, Keys.Escape
                    Me.Marks.m_list = Me.m_ReductionManager.Reduction(0)
                    Me.Marks.m_box = BoundingBox.Empty

                    Me.UpdateAttributeData()
                    Me.Attributes.ExpireLayout()
                    Instances.RedrawCanvas()
            End Select
        End Sub
        ''' <summary>
        ''' The colour is applied at once through a copy of the properties that is assigned back; no
        ''' undo record is taken.
        ''' </summary>
        Private Sub ColourPicker_ColourChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
            Dim props As GH_MarkupProperties = DirectCast(Attributes, GH_MarkupAttributes).Properties
            props.Colour = e.Colour
            DirectCast(Attributes, GH_MarkupAttributes).Properties = props
            Instances.RedrawCanvas()
        End Sub


        ''' <summary>
        ''' MarkCount is written first, then one indexed Mark chunk per stroke with its vertex count
        ''' and an indexed 2D point per vertex. Z values are not stored.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            Dim rc As Boolean = MyBase.Write(writer)

            writer.SetInt32("MarkCount", m_marks.Count)

            For i As Integer = 0 To m_marks.Count - 1
                Dim chunk As GH_IWriter = writer.CreateChunk("Mark", i)
                chunk.SetInt32("VertexCount", m_marks.Item(i).Count)

                For j As Integer = 0 To m_marks.Item(i).Count - 1
                    Dim p2d As GH_Point2D = New GH_Point2D(m_marks.Item(i).Item(j).X, m_marks.Item(i).Item(j).Y)
                    chunk.SetPoint2D("V", j, p2d)
                Next
            Next

            Return rc
        End Function
        ''' <summary>
        ''' The collection is rebuilt from scratch. A missing Mark chunk is logged and skipped so
        ''' the other strokes still load, and the base result is returned regardless. Vertices are
        ''' restored with Z set to 0.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            Dim rc As Boolean = MyBase.Read(reader)

            m_marks = New GH_MarkupCollection

            Dim markCount As Integer = reader.GetInt32("MarkCount")
            For i As Integer = 0 To markCount - 1
                Dim chunk As GH_IReader = reader.FindChunk("Mark", i)
                If (chunk Is Nothing) Then
                    reader.AddMessage("Sketch mark chunk is missing, archive is corrupt.", GH_Message_Type.error)
                    Continue For
                End If

                Dim vertCount As Integer = chunk.GetInt32("VertexCount")
                Dim mark As Polyline = New Polyline

                For j As Integer = 0 To vertCount - 1
                    Dim p2d As GH_Point2D = chunk.GetPoint2D("V", j)
                    mark.Add(p2d.x, p2d.y, 0.0R)
                Next

                m_marks.Add(mark)
            Next

            Return rc
        End Function
    End Class
End Namespace
