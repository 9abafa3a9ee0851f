' Draws and handles the canvas node for a GalapagosObject: a capsule holding a Genome box, a
' Fitness box and an icon area, plus wires and highlight boxes that tie it to the sliders listed
' in Owner.Inputs and to the object whose id is Owner.Output. Layout sets the bounds, and every
' box and grip is derived from them. PrepareForRender builds a capsule from those bounds and keeps
' it until ExpireLayout disposes it, so each change to the links calls ExpireLayout and then
' invalidates the canvas. Mouse handlers start linker interactions, open a slider menu that edits
' Owner.Inputs under undo records, or open the editor. The pens and brushes for link graphics are
' shared and built on first use.
Imports System.Windows
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports GalapagosComponents.My.Resources

Public Class GalapagosObjectAttributes
    Inherits GH_Attributes(Of GalapagosObject)

    Public Sub New(ByVal owner As GalapagosObject)
        MyBase.New(owner)
    End Sub

    '==============================================================================================
    ' Geometry Calculation
    '==============================================================================================

    Private m_ttip_mode As GP_TooltipMode = GP_TooltipMode.none
    ''' <summary>
    ''' Id of the slider whose Remove menu entry is under the mouse. Guid.Empty means nothing is
    ''' highlighted, and the post-paint handler then draws nothing.
    ''' </summary>
    Private m_highlight As Guid = Guid.Empty

    ''' <summary>
    ''' Written only by Layout. Every box, grip and the capsule shape are derived from this
    ''' rectangle rather than from Bounds.
    ''' </summary>
    Private m_objectBounds As RectangleF

    ''' <summary>
    ''' Cached shape built lazily in PrepareForRender. Nothing means it must be rebuilt before the
    ''' Objects channel can draw the node.
    ''' </summary>
    Private m_capsule As GH_Capsule

    ''' <summary>
    ''' The standard grips are turned off. The capsule gets its own grips in PrepareForRender at
    ''' GeneGrip and FitnessGrip.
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

    ''' <summary>
    ''' Disposing and clearing the capsule forces PrepareForRender to rebuild it from the new
    ''' bounds. Without this, a moved node would keep drawing its old outline and grips.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
        MyBase.ExpireLayout()

        If (m_capsule IsNot Nothing) Then
            m_capsule.Dispose()
            m_capsule = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The node is 150 by 40 units at its pivot; the boxes and grips derive from these bounds.
    ''' </summary>
    Protected Overrides Sub Layout()
        m_objectBounds = New RectangleF(Pivot, New SizeF(150, 40))
        Bounds = m_objectBounds
    End Sub

    Private Enum GP_TooltipMode
        none
        genes
        galapagos
        fitness
    End Enum

    ''' <summary>
    ''' The whole node rectangle can be picked, including the strip left of the Genome and Fitness
    ''' boxes.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal pt As PointF) As Boolean
        Return Bounds.Contains(pt)
    End Function

    ''' <summary>
    ''' The boxes are tested in order Genome, Galapagos, Fitness, and the first hit sets the mode.
    ''' With the pivot at (0,0), the point (2,30) lies in none of them and returns False. The point
    ''' (30,30) lies in FitnessBox and gives the fitness mode.
    ''' </summary>
    Public Overrides Function IsTooltipRegion(ByVal pt As PointF) As Boolean
        m_ttip_mode = GP_TooltipMode.none
        If (GeneBox.Contains(pt)) Then
            m_ttip_mode = GP_TooltipMode.genes
            Return True
        End If
        If (GalapagosBox.Contains(pt)) Then
            m_ttip_mode = GP_TooltipMode.galapagos
            Return True
        End If
        If (FitnessBox.Contains(pt)) Then
            m_ttip_mode = GP_TooltipMode.fitness
            Return True
        End If
        Return False
    End Function

    Public Overrides ReadOnly Property TooltipEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The none case returns without filling anything in. The galapagos mode falls through to Case
    ''' Else, which also shows an empty description.
    ''' </summary>
    Public Overrides Sub SetupTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs)
        Select Case m_ttip_mode
            Case GP_TooltipMode.none
                Exit Sub

            Case GP_TooltipMode.genes
                e.Icon = Chromosome_24x24
                e.Title = "Galapagos Genetic Input"
                e.Text = "Define all the sliders that are part of the Genome."
                e.Description = "Galapagos can operate on any number of Slider objects. You'll have assign certain sliders to the Galapagos object for them to become part of the 'Genome'. It is best if you can limit the slider range as much as possible, as this reduces the size of the search space." + _
                                Environment.NewLine + _
                                Environment.NewLine + _
                                "You can reference sliders in the same way you can make connections to regular Grasshopper parameters."
            Case GP_TooltipMode.fitness
                e.Icon = Fitness_24x24
                e.Title = "Galapagos Fitness Input"
                e.Text = "Define the numbers that represent the fitness."
                e.Description = "Galapagos requires a single Parameter which provides a fitness value. As Galapagos runs, it will attempt to maximize or minimize this fitness. If the parameter contains multiple values, the average will be used. Fitness parameters need not be number parameters. You can use any data type that can be auto-converted into a number." + _
                                Environment.NewLine + _
                                Environment.NewLine + _
                                "You can reference a fitness parameter in the same way you can make connections to regular Grasshopper parameters. Both floating and output parameters are allowed."

            Case Else
                e.Icon = Galapagos_24x24
                e.Title = "Galapagos Evolutionary Solver"
                e.Text = "Double click to open the Galapagos editor."
                e.Description = String.Empty
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Left-upper cell of the node. With the pivot at (0,0) it is (5,0,50,20): 5 units in from the
    ''' left edge, 50 wide and half the node height.
    ''' </summary>
    Public ReadOnly Property GeneBox As RectangleF
        Get
            Dim rec As RectangleF = m_objectBounds
            rec.X += 5
            rec.Width = 50
            rec.Height = 20
            Return rec
        End Get
    End Property

    ''' <summary>
    ''' The same cell moved down by its own height. With the pivot at (0,0) it is (5,20,50,20), so
    ''' it fills the lower half next to GeneBox.
    ''' </summary>
    Public ReadOnly Property FitnessBox As RectangleF
        Get
            Dim rec As RectangleF = GeneBox()
            rec.Y = rec.Bottom
            Return rec
        End Get
    End Property

    ''' <summary>
    ''' Everything right of x offset 55, at full height. With the pivot at (0,0) it is (55,0,95,40).
    ''' Its left edge meets the right edges of the Genome and Fitness boxes.
    ''' </summary>
    Public ReadOnly Property GalapagosBox As RectangleF
        Get
            Dim rec As RectangleF = m_objectBounds
            rec.X += 55
            rec.Width -= 55
            Return rec
        End Get
    End Property

    ''' <summary>
    ''' Sits on the node's left edge, level with the centre of GeneBox. With the pivot at (0,0) this
    ''' is (0,10).
    ''' </summary>
    Public ReadOnly Property GeneGrip As PointF
        Get
            Dim rec As RectangleF = GeneBox()
            Return New PointF(m_objectBounds.X, rec.Y + 0.5F * rec.Height)
        End Get
    End Property

    ''' <summary>
    ''' Sits on the node's bottom edge, below the centre of FitnessBox. With the pivot at (0,0) this
    ''' is (30,40).
    ''' </summary>
    Public ReadOnly Property FitnessGrip As PointF
        Get
            Dim rec As RectangleF = FitnessBox()
            Return New PointF(rec.X + 0.5F * rec.Width, m_objectBounds.Bottom)
        End Get
    End Property

    '==============================================================================================
    ' UI Mouse Handling
    '==============================================================================================

    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
        ' A left press within 10 units of a grip starts a linker interaction on the canvas. The
        ' gene grip is tested first. With the pivot at (0,0) the two grips are about 42 units
        ' apart, so their 10-unit zones never overlap.
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            Dim gd As Single = GH_GraphicsUtil.Distance(e.CanvasLocation, GeneGrip())
            If (gd <= 10) Then
                Dim il As New GalapagosGenomeLinker(sender, e, Owner)
                sender.ActiveInteraction = il
                Return GH_ObjectResponse.Handled
            End If

            Dim hd As Single = GH_GraphicsUtil.Distance(e.CanvasLocation, FitnessGrip())
            If (hd <= 10) Then
                Dim hl As New GalapagosFitnessLinker(sender, e, Owner)
                sender.ActiveInteraction = hl
                Return GH_ObjectResponse.Handled
            End If
        End If

        ' Right clicks outside GeneBox, and presses away from the grips, fall through to the base
        ' behaviour.
        If (e.Button = Windows.Forms.MouseButtons.Right) Then
            If (GeneBox().Contains(e.CanvasLocation)) Then
                ShowGenomeMenu(e.ControlLocation)
                Return GH_ObjectResponse.Handled
            End If
        End If

        Return MyBase.RespondToMouseDown(sender, e)
    End Function

    ''' <summary>
    ''' A double click anywhere in the node opens the owner's editor.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If (m_objectBounds.Contains(e.CanvasLocation)) Then
            Owner.DisplayEditor()
            Return GH_ObjectResponse.Handled
        End If
        Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    '==============================================================================================
    ' Slider/Gene Menu Building & Callbacks
    '==============================================================================================

    Private Sub SliderStatistics(ByRef sliderCount As Integer, ByRef sliderCountSelected As Integer)
        sliderCount = 0
        sliderCountSelected = 0

        Dim doc As GH_Document = Owner.OnPingDocument()
        If (doc Is Nothing) Then Exit Sub

        For Each obj As IGH_DocumentObject In doc.Objects
            If (obj.ComponentGuid = GH_NumberSlider.SliderGuid) Then
                sliderCount += 1
                If (obj.Attributes.Selected) Then
                    sliderCountSelected += 1
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the menu fresh on each right click. The first two items replace the gene links. The
    ''' Remove Slider submenu lists the current links. Each submenu entry stores its slider Guid in
    ''' Tag, where the remove and hover handlers read it back.
    ''' </summary>
    Private Sub ShowGenomeMenu(ByVal pt As Point)
        Dim doc As GH_Document = Owner.OnPingDocument()
        If (doc Is Nothing) Then Exit Sub

        Dim ToolMenu As New ToolStripDropDownMenu()
        ToolMenu.ShowItemToolTips = True
        ToolMenu.ShowImageMargin = True
        ' The closing handler clears the highlight and detaches both this handler and the canvas
        ' paint handler attached at the end of this method.
        AddHandler ToolMenu.Closing, AddressOf Menu_GeneMenuClosing

        Dim sliderCount As Integer
        Dim sliderCountSelected As Integer
        SliderStatistics(sliderCount, sliderCountSelected)

        Dim item0, item1, itemRemove As ToolStripMenuItem
        item0 = GH_DocumentObject.Menu_AppendItem(ToolMenu, "All Sliders", AddressOf Menu_AllSliders, sliderCount > 0)
        item1 = GH_DocumentObject.Menu_AppendItem(ToolMenu, "Selected Sliders", AddressOf Menu_SelectedSliders, sliderCountSelected > 0)
        item0.ToolTipText = "Create a link to all the Number Slider objects in the document"
        item1.ToolTipText = "Create a link to all the selected Number Slider objects in the document"

        GH_DocumentObject.Menu_AppendSeparator(ToolMenu)
        itemRemove = GH_DocumentObject.Menu_AppendItem(ToolMenu, "Remove Slider")

        For i As Integer = 0 To Owner.Inputs.Count - 1
            Dim id As Guid = Owner.Inputs(i)
            Dim obj As IGH_DocumentObject = doc.FindObject(id, True)
            ' Links whose id no longer resolves in the document get no Remove entry.
            If (obj Is Nothing) Then Continue For
            Dim mi As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(itemRemove.DropDown, obj.NickName, AddressOf Menu_RemoveSlider)
            mi.Tag = id
            AddHandler mi.MouseEnter, AddressOf Menu_RemoveSliderMouseEnter
            AddHandler mi.MouseLeave, AddressOf Menu_RemoveSliderMouseLeave
        Next

        ToolMenu.Show(Instances.ActiveCanvas, pt)
        ' Attached after the menu is shown, so the dark red highlight can be painted on the canvas
        ' while the mouse moves over Remove entries.
        AddHandler Instances.ActiveCanvas.CanvasPostPaintObjects, AddressOf Menu_CanvasPaintSliderHighlight
    End Sub

    ''' <summary>
    ''' Replaces the whole link list rather than adding to it. The undo record is taken before
    ''' Inputs is cleared, so undo restores the previous list. Sliders are matched here by type, not
    ''' by component id.
    ''' </summary>
    Private Sub Menu_AllSliders(ByVal sender As Object, ByVal e As EventArgs)
        Dim doc As GH_Document = Owner.OnPingDocument()
        If (doc Is Nothing) Then Exit Sub

        Owner.RecordUndoEvent("Galapagos Gene change")
        Owner.Inputs.Clear()
        For Each obj As IGH_DocumentObject In doc.Objects
            If (obj Is Nothing) Then
            ElseIf (TypeOf (obj) Is GH_NumberSlider) Then
                Owner.Inputs.Add(obj.InstanceGuid)
            End If
        Next

        ' Rebuilds the capsule and repaints so the new wires show at once.
        ExpireLayout()
        Instances.InvalidateCanvas()
    End Sub

    ''' <summary>
    ''' Same as Menu_AllSliders, but objects that are not selected are skipped. If nothing is
    ''' selected, the result is an empty link list.
    ''' </summary>
    Private Sub Menu_SelectedSliders(ByVal sender As Object, ByVal e As EventArgs)
        Dim doc As GH_Document = Owner.OnPingDocument()
        If (doc Is Nothing) Then Exit Sub

        Owner.RecordUndoEvent("Galapagos Gene change")
        Owner.Inputs.Clear()
        For Each obj As IGH_DocumentObject In doc.Objects
            If (obj Is Nothing) Then
            ElseIf (Not obj.Attributes.Selected) Then
            ElseIf (TypeOf (obj) Is GH_NumberSlider) Then
                Owner.Inputs.Add(obj.InstanceGuid)
            End If
        Next

        ExpireLayout()
        Instances.InvalidateCanvas()
    End Sub

    ''' <summary>
    ''' Removes the Guid stored in the clicked entry's Tag, after recording an undo event.
    ''' </summary>
    Private Sub Menu_RemoveSlider(ByVal sender As Object, ByVal e As EventArgs)
        Dim mi As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If (mi Is Nothing) Then Exit Sub

        Owner.RecordUndoEvent("Galapagos Gene change")
        Owner.Inputs.Remove(CType(mi.Tag, Guid))

        ExpireLayout()
        Instances.InvalidateCanvas()
    End Sub

    ''' <summary>
    ''' The sender is cast directly, because this handler is only attached to the Remove submenu
    ''' entries, whose Tag is always a Guid.
    ''' </summary>
    Private Sub Menu_RemoveSliderMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        m_highlight = CType(CType(sender, ToolStripMenuItem).Tag, Guid)
        Instances.InvalidateCanvas()
    End Sub

    Private Sub Menu_RemoveSliderMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        m_highlight = Guid.Empty
        Instances.InvalidateCanvas()
    End Sub

    Private Sub Menu_GeneMenuClosing(ByVal sender As Object, ByVal e As EventArgs)
        m_highlight = Guid.Empty
        RemoveHandler CType(sender, ToolStripDropDownMenu).Closing, AddressOf Menu_GeneMenuClosing
        RemoveHandler Instances.ActiveCanvas.CanvasPostPaintObjects, AddressOf Menu_CanvasPaintSliderHighlight
        Instances.InvalidateCanvas()
    End Sub

    ''' <summary>
    ''' Draws a 3-unit dark red frame 3 units outside the hovered slider's bounds. For example,
    ''' bounds (10,10,100,20) give the frame (7,7,106,26). The pen is created and disposed on each
    ''' paint.
    ''' </summary>
    Private Sub Menu_CanvasPaintSliderHighlight(ByVal sender As GH_Canvas)
        If (m_highlight = Guid.Empty) Then Exit Sub

        Dim doc As GH_Document = Owner.OnPingDocument()
        If (doc Is Nothing) Then Exit Sub

        Dim obj As IGH_DocumentObject = doc.FindObject(m_highlight, True)
        If (obj Is Nothing) Then Exit Sub

        Dim rec As Rectangle = GH_Convert.ToRectangle(obj.Attributes.Bounds)
        rec.Inflate(3, 3)

        Dim H As New Pen(Color.DarkRed, 3)
        sender.Graphics.DrawRectangle(H, rec)
        H.Dispose()
    End Sub

    '==============================================================================================
    ' Renderng Methods
    '==============================================================================================

    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)

        ' Builds the capsule only when ExpireLayout has cleared it, so repeated renders reuse one
        ' shape. One grip is added with only a Y value, at the gene grip height. The other is
        ' added with both coordinates, at the fitness grip on the bottom edge.
        If (m_capsule Is Nothing) Then
            m_capsule = GH_Capsule.CreateCapsule(m_objectBounds, GH_Palette.Transparent, 3, 6)
            m_capsule.Font = GH_FontServer.Large
            m_capsule.TextOrientation = GH_Orientation.horizontal_center

            Dim geneRec As RectangleF = GeneBox()
            Dim fitnessRec As RectangleF = FitnessBox()
            m_capsule.AddInputGrip(GeneGrip.Y)
            m_capsule.AddInputGrip(FitnessGrip.X, FitnessGrip.Y)
        End If

    End Sub

    ''' <summary>
    ''' Channel value 0 carries the link graphics, which are kept apart from the node body drawn on
    ''' the Objects channel. Remote highlight boxes appear only while the node is selected, but
    ''' wires are always drawn.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

        If (channel = CType(0, GH_CanvasChannel)) Then
            If (Me.Selected) Then RenderRemoteBoxes(graphics)
            RenderWires(graphics)
        End If

        If (channel = GH_CanvasChannel.Objects) Then
            If (Not m_capsule Is Nothing) Then
                m_capsule.Render(graphics, Selected, False, False)
                Dim sf As New StringFormat()
                sf.Alignment = StringAlignment.Near
                sf.LineAlignment = StringAlignment.Center
                ' The labels stay on one line, left aligned and vertically centred in their boxes,
                ' and are cut with an ellipsis if they are too wide.
                sf.Trimming = StringTrimming.EllipsisCharacter
                sf.FormatFlags = StringFormatFlags.NoWrap
                graphics.DrawString("Genome", GH_FontServer.Standard, Brushes.Black, GeneBox(), sf)
                graphics.DrawString("Fitness", GH_FontServer.Standard, Brushes.Black, FitnessBox(), sf)

                Dim glb As RectangleF = GalapagosBox()
                ' Centres the 24-pixel icon in GalapagosBox. With the pivot at (0,0) the box is
                ' (55,0,95,40), which gives the centre (102,20) and the icon rectangle
                ' (90,8,24,24).
                Dim gcX As Integer = CInt(Math.Floor(0.5F * (glb.Left + glb.Right)))
                Dim gcY As Integer = CInt(Math.Floor(0.5F * (glb.Top + glb.Bottom)))
                graphics.DrawImage(Owner.Icon_24x24, New Rectangle(gcX - 12, gcY - 12, 24, 24))
            End If
        End If

    End Sub


    ''' <summary>
    ''' The fitness target gets the green box and each gene link gets the pink box. Ids that do not
    ''' resolve are skipped in RenderRemoteBox.
    ''' </summary>
    Private Sub RenderRemoteBoxes(ByVal G As Graphics)
        Dim doc As GH_Document = Owner.OnPingDocument()
        If (doc Is Nothing) Then Exit Sub

        RenderRemoteBox(G, doc, Owner.Output, TargetBoxFill, TargetBoxEdge)
        For Each id As Guid In Owner.Inputs
            RenderRemoteBox(G, doc, id, SourceBoxFill, SourceBoxEdge)
        Next
    End Sub

    ''' <summary>
    ''' Fills and outlines the object's bounds, grown by 3 units on each side.
    ''' </summary>
    Private Sub RenderRemoteBox(ByVal G As Graphics, ByVal doc As GH_Document, ByVal id As Guid, ByVal fill As Brush, ByVal edge As Pen)
        Dim obj As IGH_DocumentObject = doc.FindObject(id, True)
        If (obj Is Nothing) Then Exit Sub

        Dim sourceBox As Rectangle = GH_Convert.ToRectangle(obj.Attributes.Bounds)
        sourceBox.Inflate(3, 3)
        G.FillRectangle(fill, sourceBox)
        G.DrawRectangle(edge, sourceBox)
    End Sub


    ''' <summary>
    ''' Selection picks the opaque 3-unit pens with arrow caps. Otherwise the faint pens with alpha
    ''' 40 are used. Fitness wires start at FitnessGrip and gene wires at GeneGrip.
    ''' </summary>
    Private Sub RenderWires(ByVal G As Graphics)
        Dim doc As GH_Document = Owner.OnPingDocument()
        If (doc Is Nothing) Then Exit Sub

        If (Me.Selected) Then
            RenderTargetWire(G, doc, Owner.Output, FitnessGrip, TargetWire_Thick)
            For Each id As Guid In Owner.Inputs
                RenderWire(G, doc, id, GeneGrip, SourceWire_Thick)
            Next
        Else
            RenderTargetWire(G, doc, Owner.Output, FitnessGrip, TargetWire_Thin)
            For Each id As Guid In Owner.Inputs
                RenderWire(G, doc, id, GeneGrip, SourceWire_Thin)
            Next
        End If

    End Sub

    Private Sub RenderWire(ByVal G As Graphics, ByVal doc As GH_Document, ByVal id As Guid, ByVal grip As PointF, ByVal edge As Pen)
        Dim obj As IGH_DocumentObject = doc.FindObject(id, True)
        If (obj Is Nothing) Then Exit Sub

        Dim sourceBox As Rectangle = GH_Convert.ToRectangle(obj.Attributes.Bounds)
        ' When selected, the bounds grow by 5 units while the remote box grows by 3. The wire
        ' therefore ends 2 units outside the drawn frame.
        If (Me.Selected) Then sourceBox.Inflate(5, 5)
        Dim sourcePath As GraphicsPath = SourceWirePath(grip, sourceBox)
        G.DrawPath(edge, sourcePath)
        sourcePath.Dispose()
    End Sub

    ''' <summary>
    ''' This lookup passes False as its second argument, unlike the other FindObject calls here. A
    ''' top-level target gets a wire entering its top centre. Any other target gets a wire entering
    ''' the middle of its right edge.
    ''' </summary>
    Private Sub RenderTargetWire(ByVal G As Graphics, ByVal doc As GH_Document, ByVal id As Guid, ByVal grip As PointF, ByVal edge As Pen)
        Dim obj As IGH_DocumentObject = doc.FindObject(id, False)
        If (obj Is Nothing) Then Exit Sub

        Dim targetBox As Rectangle = GH_Convert.ToRectangle(obj.Attributes.Bounds)
        If (Me.Selected) Then targetBox.Inflate(5, 5)
        Dim targetPath As GraphicsPath = Nothing
        If (obj.Attributes.IsTopLevel) Then
            targetPath = FloatingTargetWirePath(grip, targetBox)
        Else
            targetPath = LinkedTargetWirePath(grip, targetBox)
        End If
        G.DrawPath(edge, targetPath)
        targetPath.Dispose()
    End Sub


    ''' <summary>
    ''' The wire ends at the point of the box nearest the grip. The first control point lies left of
    ''' the anchor by half the straight distance, so the curve leaves the left-edge grip heading
    ''' left. The last two points are equal. Example: anchor (0,10) and box (-200,0,100,40) give
    ''' source (-100,10), distance 100 and first control (-50,10).
    ''' </summary>
    Public Shared Function SourceWirePath(ByVal anchor As PointF, ByVal target As RectangleF) As GraphicsPath
        Dim source As PointF = GH_GraphicsUtil.BoxClosestPoint(anchor, target)
        Dim distance As Single = GH_GraphicsUtil.Distance(anchor, source)

        Dim path As New GraphicsPath()
        path.AddBezier(anchor, _
                       New PointF(anchor.X - 0.5F * distance, anchor.Y), _
                       source, _
                       source _
                       )
        Return path
    End Function

    ''' <summary>
    ''' The curve leaves the bottom grip heading down and enters the target's top centre from above.
    ''' Each control point is offset by half the vertical gap, with a floor of 5. Example: anchor
    ''' (30,40) and top centre (80,140) give controls (30,90) and (80,90).
    ''' </summary>
    Public Shared Function FloatingTargetWirePath(ByVal anchor As PointF, ByVal target As RectangleF) As GraphicsPath
        Dim source As New PointF(target.X + 0.5F * target.Width, target.Top)
        Dim distance As Single = Math.Abs(anchor.Y - source.Y)
        If (distance < 5) Then distance = 5

        Dim path As New GraphicsPath()
        path.AddBezier(anchor, _
                       New PointF(anchor.X, anchor.Y + distance / 2), _
                       New PointF(source.X, source.Y - distance / 2), _
                       source _
                       )
        Return path
    End Function

    ''' <summary>
    ''' The curve ends at the middle of the target's right edge. The last control point lies to its
    ''' right, so the wire arrives moving left. Example: anchor (30,40) and end point (200,60) give
    ''' a gap of 20, with controls (30,50) and (210,60).
    ''' </summary>
    Public Shared Function LinkedTargetWirePath(ByVal anchor As PointF, ByVal target As RectangleF) As GraphicsPath
        Dim source As New PointF(target.Right, target.Top + 0.5F * target.Height)
        Dim distance As Single = Math.Abs(anchor.Y - source.Y)
        If (distance < 5) Then distance = 5

        Dim path As New GraphicsPath()
        path.AddBezier(anchor, _
                       New PointF(anchor.X, anchor.Y + distance / 2), _
                       New PointF(source.X + distance / 2, source.Y), _
                       source _
                       )
        Return path
    End Function

    ''' <summary>
    ''' Each shared brush and pen below is created on first access and then returned to every
    ''' instance. The colours tie them together: pink for gene sources, green for the fitness
    ''' target, and alpha 40 for the thin wire pens.
    ''' </summary>
    Private Shared m_sourceBox_fill As Brush
    Public Shared ReadOnly Property SourceBoxFill() As Brush
        Get
            If (Not (m_sourceBox_fill Is Nothing)) Then Return m_sourceBox_fill
            m_sourceBox_fill = New SolidBrush(Color.FromArgb(100, 255, 0, 150))
            Return m_sourceBox_fill
        End Get
    End Property

    Private Shared m_sourceBox_edge As Pen
    Public Shared ReadOnly Property SourceBoxEdge() As Pen
        Get
            If (Not (m_sourceBox_edge Is Nothing)) Then Return m_sourceBox_edge
            m_sourceBox_edge = New Pen(Color.FromArgb(150, 0, 50))
            Return m_sourceBox_edge
        End Get
    End Property

    Private Shared m_sourceWire_thin As Pen
    Public Shared ReadOnly Property SourceWire_Thin() As Pen
        Get
            If (Not (m_sourceWire_thin Is Nothing)) Then Return m_sourceWire_thin
            m_sourceWire_thin = New Pen(Color.FromArgb(40, 150, 0, 50), 1)
            m_sourceWire_thin.StartCap = LineCap.Round
            m_sourceWire_thin.EndCap = LineCap.RoundAnchor
            Return m_sourceWire_thin
        End Get
    End Property

    Private Shared m_sourceWire_thick As Pen
    Public Shared ReadOnly Property SourceWire_Thick() As Pen
        Get
            If (Not (m_sourceWire_thick Is Nothing)) Then Return m_sourceWire_thick
            m_sourceWire_thick = New Pen(Color.FromArgb(150, 0, 50), 3)
            m_sourceWire_thick.StartCap = LineCap.Round
            m_sourceWire_thick.CustomEndCap = WireArrow()
            Return m_sourceWire_thick
        End Get
    End Property

    Private Shared m_targetBox_fill As Brush
    Public Shared ReadOnly Property TargetBoxFill() As Brush
        Get
            If (Not (m_targetBox_fill Is Nothing)) Then Return m_targetBox_fill
            m_targetBox_fill = New SolidBrush(Color.FromArgb(100, 0, 255, 150))
            Return m_targetBox_fill
        End Get
    End Property

    Private Shared m_targetBox_edge As Pen
    Public Shared ReadOnly Property TargetBoxEdge() As Pen
        Get
            If (Not (m_targetBox_edge Is Nothing)) Then Return m_targetBox_edge
            m_targetBox_edge = New Pen(Color.FromArgb(0, 150, 50))
            Return m_targetBox_edge
        End Get
    End Property

    Private Shared m_targetWireThin As Pen
    Public Shared ReadOnly Property TargetWire_Thin() As Pen
        Get
            If (Not (m_targetWireThin Is Nothing)) Then Return m_targetWireThin
            m_targetWireThin = New Pen(Color.FromArgb(40, 0, 150, 50), 2)
            m_targetWireThin.StartCap = LineCap.Round
            m_targetWireThin.EndCap = LineCap.RoundAnchor
            Return m_targetWireThin
        End Get
    End Property

    Private Shared m_targetWireThick As Pen
    Public Shared ReadOnly Property TargetWire_Thick() As Pen
        Get
            If (Not (m_targetWireThick Is Nothing)) Then Return m_targetWireThick
            m_targetWireThick = New Pen(Color.FromArgb(0, 150, 50), 3)
            m_targetWireThick.StartCap = LineCap.Round
            m_targetWireThick.CustomEndCap = WireArrow()
            Return m_targetWireThick
        End Get
    End Property

    ''' <summary>
    ''' Builds an open V with arms from (-2,-2) and (2,-2) meeting at the origin. The cap is passed
    ''' as a stroke path on an ArrowAnchor base with flat stroke caps. Both thick wire pens use this
    ''' cap as their end cap.
    ''' </summary>
    Public Shared Function WireArrow() As CustomLineCap
        Dim s As Single = 2

        Dim gp As New GraphicsPath()
        gp.AddLines(New PointF() {New PointF(-1 * s, -1 * s), _
                                  New PointF(0, 0), _
                                  New PointF(1 * s, -1 * s) _
                                 })

        Dim cap As New CustomLineCap(Nothing, gp, LineCap.ArrowAnchor)
        cap.SetStrokeCaps(LineCap.Flat, LineCap.Flat)
        gp.Dispose()
        Return cap
    End Function


End Class
