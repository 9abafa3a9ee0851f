Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Defines a management/layout class with consistent function calls for positioning and
  ''' style changing.
  ''' </summary>
  Partial Public MustInherit Class GH_Attributes
    Implements IGH_Attributes

#Region "members"
    ''' <summary>
    ''' Backing field for Parent. Nothing here means this object is the top of its chain, which
    ''' IsTopLevel, GetTopLevel and Selected all depend on.
    ''' </summary>
    Private runtime_parent As IGH_Attributes

    ''' <summary>
    ''' Defines the registered pivot point.
    ''' </summary>
    ''' <remarks>
    ''' Movement events will alter the pivot point. Any click event that starts within
    ''' the bounding box of the item will make a note of the pivot point, so that all
    ''' relative movements can be calculated.
    ''' </remarks>
    Protected m_pivot As PointF

    ''' <summary>
    ''' Defines the content box as layed out last time.
    ''' </summary>
    Protected m_contentbox As RectangleF

    ''' <summary>
    ''' Defines the bounding box as layed out last time.
    ''' </summary>
    Protected m_boundingbox As RectangleF

    ''' <summary>
    ''' Defines whether Layout() need be called.
    ''' </summary>
    Private m_layout_expired As Boolean = True

    ''' <summary>
    ''' Defines whether this object is selected on the canvas.
    ''' </summary>
    Protected m_selected As Boolean = False

    ''' <summary>
    ''' Shared by all instances and filled lazily by the first RenderBalloon call, each converted
    ''' once to 32bpp premultiplied ARGB and then reused.
    ''' </summary>
    Private Shared _Balloon_Info_ As Bitmap
    Private Shared _Balloon_Warning_ As Bitmap
    Private Shared _Balloon_Error_ As Bitmap

#End Region

#Region "public properties"
    ''' <summary>
    ''' Gets the location of the input grip of the component.
    ''' </summary>
    Public Overridable ReadOnly Property HasInputGrip() As Boolean Implements IGH_Attributes.HasInputGrip
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Gets the location of the output grip of the component.
    ''' </summary>
    Public Overridable ReadOnly Property HasOutputGrip() As Boolean Implements IGH_Attributes.HasOutputGrip
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Gets the location of the input grip of the component.
    ''' </summary>
    Public Overridable ReadOnly Property InputGrip() As PointF Implements IGH_Attributes.InputGrip
      Get
        ' Left edge at the vertical middle of the last laid-out bounding box; Top 10 and Bottom 30
        ' give Y 20. The value stays stale until Layout runs.
        Return New PointF(m_boundingbox.Left, 0.5F * (m_boundingbox.Top + m_boundingbox.Bottom))
      End Get
    End Property
    ''' <summary>
    ''' Gets the location of the output grip of the component.
    ''' </summary>
    Public Overridable ReadOnly Property OutputGrip() As PointF Implements IGH_Attributes.OutputGrip
      Get
        ' Right-edge counterpart of InputGrip, at the same height.
        Return New PointF(m_boundingbox.Right, 0.5F * (m_boundingbox.Top + m_boundingbox.Bottom))
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the pivot position on the canvas.
    ''' </summary>
    Public Overridable Property Pivot() As PointF Implements IGH_Attributes.Pivot
      Get
        Return m_pivot
      End Get
      Set(ByVal value As PointF)
        m_pivot = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the content box on the canvas.
    ''' </summary>
    Public Overridable Property ContentBox() As RectangleF Implements IGH_Attributes.ContentBox
      Get
        Return m_contentbox
      End Get
      Set(ByVal value As RectangleF)
        m_contentbox = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the bounding box of all the graphics this object wants to draw.
    ''' </summary>
    Public Overridable Property BoundingBox() As RectangleF Implements IGH_Attributes.Bounds
      Get
        Return m_boundingbox
      End Get
      Set(ByVal Value As RectangleF)
        m_boundingbox = Value
      End Set
    End Property

    ''' <summary>
    ''' This type of instance has no Balloon Text.
    ''' </summary>
    Public Overridable ReadOnly Property AllowMessageBalloon As Boolean Implements IGH_Attributes.AllowMessageBalloon
      Get
        Return True
      End Get
    End Property
    Public Overridable ReadOnly Property BalloonBox() As Rectangle Implements IGH_Attributes.BalloonBox
      Get
        Return Rectangle.Empty
      End Get
    End Property
#End Region

#Region "public methods"
    ''' <summary>
    ''' Decides whether a given point can be used to select this object on the canvas.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function IsPickPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsPickPoint
      ' Picking uses the bounding box, whereas menus and tooltips use the smaller content box.
      Return m_boundingbox.Contains(pt)
    End Function
    ''' <summary>
    ''' Decides whether a given rectangle selects or crosses this object on the canvas.
    ''' </summary>
    ''' <param name="rec"></param>
    ''' <param name="method"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function IsPickPoint(ByVal rec As RectangleF, ByVal method As GH_PickBox) As Boolean Implements IGH_Attributes.IsPickPoint
      Select Case method
        ' Window needs the whole bounding box inside the selection rectangle, while Crossing
        ' accepts any overlap. Any other method never selects.
        Case GH_PickBox.Window : Return rec.Contains(m_boundingbox)
        Case GH_PickBox.Crossing : Return rec.IntersectsWith(m_boundingbox)
        Case Else : Return False
      End Select
    End Function
    ''' <summary>
    ''' Decides whether a given point can be used to fetch context menu's from this object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function IsMenuPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsMenuPoint
      Return m_contentbox.Contains(pt)
    End Function

    ''' <summary>
    ''' Utility method for easy window box - path comparison.
    ''' </summary>
    ''' <param name="path">GraphicsPath to test.</param>
    ''' <param name="box">Selection RectBox.</param>
    ''' <returns>True if the GraphicsPath is enclosed by the RectangleF, false otherwise.</returns>
    Protected Shared Function PathBoxRelation_Window(ByVal path As GraphicsPath, ByVal box As RectangleF, ByVal fuzz As Single) As Boolean
      If path Is Nothing Then Return False
      Dim rec As RectangleF = path.GetBounds()
      ' Fuzz grows the bounds on every side, so the box must also enclose a margin of fuzz around
      ' the path. Zero fuzz tests the raw bounds.
      rec.Inflate(fuzz, fuzz)
      Return box.Contains(rec)
    End Function
    ''' <summary>
    ''' Utility method for crossing box - path comparison.
    ''' </summary>
    ''' <param name="path">GraphicsPath to test.</param>
    ''' <param name="box">Selection RectBox.</param>
    ''' <returns>True if the GraphicsPath and the RectangleF cross each other, false otherwise.</returns>
    Protected Shared Function PathBoxRelation_Crossing(ByVal path As GraphicsPath, ByVal box As RectangleF, fuzz As Single) As Boolean
      If path Is Nothing Then Return False

      Dim rec As RectangleF = path.GetBounds()
      rec.Inflate(fuzz, fuzz)

      ' Cheap bounds rejection before any Region or Graphics is created.
      If Not box.IntersectsWith(rec) Then Return False        'Check bounds for quick rejection

      Dim fillPath As GraphicsPath = path
      ' Widening with a pen of width fuzz turns the outline into a filled band, so a thin or open
      ' path such as a wire can be crossed by a box that misses the exact line. The clone leaves
      ' the caller's path unchanged. With zero fuzz the path's own fill region is tested.
      If (fuzz > 0) Then
        Dim pen As New Pen(Color.Black, fuzz)
        fillPath = DirectCast(path.Clone(), GraphicsPath)
        fillPath.Widen(pen)
        pen.Dispose()
      End If

      Dim fillRegion As New Region(fillPath)
      fillRegion.Intersect(box)
      ' Region.IsEmpty needs a Graphics for its coordinate space. Without one from the active
      ' canvas, the answer is false, meaning not crossing.
      Dim gr As System.Drawing.Graphics = GH_InstanceServer.ActiveCanvas.GetGraphicsObject(True)
      Dim ans As Boolean = False
      If (gr IsNot Nothing) Then
        ans = Not fillRegion.IsEmpty(gr)
        gr.Dispose()
      End If

      ' Only the widened clone is disposed here; the caller keeps ownership of the path passed in.
      If (fuzz > 0) Then fillPath.Dispose()
      fillRegion.Dispose()
      Return ans
    End Function

    ''' <summary>
    ''' Decides whether a given point can start a tooltip search.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function IsTtipPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsTtipPoint
      Return m_contentbox.Contains(pt)
    End Function

    ''' <summary>
    ''' Gets a value indicating whether this object displays tooltips.
    ''' </summary>
    Public Overridable ReadOnly Property TooltipEnabled() As Boolean Implements IGH_Attributes.TooltipEnabled
      Get
        Return True
      End Get
    End Property

    Public Overridable Function TooltipSetup(ByVal tooltip As IGH_Tooltip, ByVal canvas_location As PointF) As Boolean Implements IGH_Attributes.TooltipSetup
      tooltip.Title = PathName
      tooltip.Text = Owner.Description
      tooltip.Description = Owner.InstanceDescription
      tooltip.Icon = Owner.Icon_24x24

      If TypeOf Owner Is IGH_Param Then
        Dim par As IGH_Param = DirectCast(Owner, IGH_Param)
        Dim ttp As String = par.TypeName
        ' The suffix shows access: "[…]" for list, "{…;…;…}" for tree, and nothing for item, e.g.
        ' "Number[…]".
        If par.Access = GH_ParamAccess.list Then ttp &= "[…]"
        If par.Access = GH_ParamAccess.tree Then ttp &= "{…;…;…}"

        tooltip.Title = String.Format("{0} ({1})", PathName, ttp)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Only marks the layout as stale; the recompute waits for the next Layout call.
    ''' ExpireLayout_Internal lets derived types drop cached shapes at the same moment.
    ''' </summary>
    Public Sub ExpireLayout() Implements IGH_Attributes.ExpireLayout
      m_layout_expired = True
      ExpireLayout_Internal()
    End Sub
    ''' <summary>
    ''' Override this function for internal (derived class) cleanup procedures
    ''' </summary>
    ''' <remarks>
    ''' OVERRIDES SHOULD BE SEALED
    ''' </remarks>
    Protected Overridable Sub ExpireLayout_Internal()
    End Sub
    ''' <summary>
    ''' Forces a layout call. Careful, this function should be quite fast.
    ''' </summary>
    Public Sub Layout()
      ' Repeated calls are cheap while the layout is current. The flag is cleared only after
      ' Layout_Internal returns, so if it throws the layout stays expired and is tried again.
      If Not m_layout_expired Then Exit Sub

      Layout_Internal()
      m_layout_expired = False
    End Sub
    ''' <summary>
    ''' Derived types of attributes should implement this function just like the Render_Internal function.
    ''' </summary>
    Protected MustOverride Sub Layout_Internal()

    ''' <summary>
    ''' Renders a balloon to the Graphics object.
    ''' </summary>
    ''' <param name="G">Graphics object to draw on</param>
    ''' <param name="owner">The source object</param>
    ''' <param name="box">The balloon box - ensure you used some kind of GH_Balloon_XXX method to fetch this box</param>
    Public Shared Sub RenderBalloon(ByVal G As Graphics, ByVal owner As IGH_ActiveObject, ByVal box As Rectangle)
      If box.IsEmpty Then Exit Sub

      ' The icon is 24 by 24 and shifted 3 up and 3 left of the balloon box, so it overhangs it.
      ' For example, a box at (183, 34) gives an icon rectangle of (180, 31, 24, 24).
      box = GetBalloonIconBox(box)

      If _Balloon_Info_ Is Nothing Then
        _Balloon_Info_ = GH_IconTable.To32BppPArgb(My.Resources.Res_ObjectIcons.Balloon_Info_24x24)
      End If
      If _Balloon_Warning_ Is Nothing Then
        _Balloon_Warning_ = GH_IconTable.To32BppPArgb(My.Resources.Res_ObjectIcons.Balloon_Warning_24x24)
      End If
      If _Balloon_Error_ Is Nothing Then
        _Balloon_Error_ = GH_IconTable.To32BppPArgb(My.Resources.Res_ObjectIcons.Balloon_Error_24x24)
      End If

      ' Blank, and any level not listed, draws no icon.
      Select Case owner.RuntimeMessageLevel
        Case GH_RuntimeMessageLevel.Blank
          'Render nothing
        Case GH_RuntimeMessageLevel.Remark
          G.DrawImage(_Balloon_Info_, box)
        Case GH_RuntimeMessageLevel.Warning
          G.DrawImage(_Balloon_Warning_, box)
        Case GH_RuntimeMessageLevel.Error
          G.DrawImage(_Balloon_Error_, box)
      End Select
    End Sub
    ''' <summary>
    ''' Computes where the balloon should be found. 
    ''' </summary>
    ''' <param name="shape">RectangleF bounding box of the capsule.</param>
    ''' <returns></returns>
    Public Shared Function GetBalloonBox(ByVal shape As RectangleF) As Rectangle
      ' The balloon is 17 by 14 and sits just above the top-right corner of the shape. For
      ' example, shape Right 200 and Top 50 give Rectangle(183, 34, 17, 14), whose bottom edge is
      ' at 48, 2 units above the shape.
      Dim pt As Point = GH_Convert.ToPoint(New PointF((shape.Right), (shape.Top)))
      pt.X -= 17
      pt.Y -= 16

      Return New Rectangle(pt, New Size(17, 14))
    End Function
    ''' <summary>
    ''' Converts balloon extents to balloon icon rectangle extents.
    ''' </summary>
    ''' <param name="balloonBox"></param>
    ''' <returns></returns>
    Private Shared Function GetBalloonIconBox(ByVal balloonBox As Rectangle) As Rectangle
      balloonBox.X -= 3
      balloonBox.Y -= 3
      balloonBox.Width = 24
      balloonBox.Height = 24

      Return balloonBox
    End Function

#Region "grouping"
    ''' <summary>
    ''' Gets a value indicating whether this attribute object is the first in a chain of attributes.
    ''' <para>Typically there will be only 1 attribute object in a chain (itself).</para>
    ''' <para>Modules/Collections with custom layout support more attribute objects in the chain.</para> 
    ''' <para>If a an attribute object is the only one in a chain, it will return True on this accessor.</para> 
    ''' </summary>
    Public Overridable ReadOnly Property IsTopLevel As Boolean Implements IGH_Attributes.IsTopLevel
      Get
        Return (Parent Is Nothing)
      End Get
    End Property
    ''' <summary>
    ''' Gets the top level IGH_Attributes in this chain. The <see cref="IsTopLevel"/> property will return True for the object returned by this method.
    ''' </summary>
    Public Overridable ReadOnly Property GetTopLevel As IGH_Attributes Implements IGH_Attributes.GetTopLevel
      Get
        If IsTopLevel Then Return Me
        ' Walks up the Parent links recursively, so those links must not form a cycle.
        Return Parent.GetTopLevel
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the parent element of the attributes.
    ''' </summary>
    ''' <remarks>
    ''' Parent elements do not have their positions set by layout elements.
    ''' CHILD ELEMENTS WILL OFTEN RELY ON THEIR PARENTS FOR FILE I/O TASKS.
    ''' PARENT ELEMENTS DEFINE THE SELECTION STATUS.
    ''' Parent elements are responsible for managing the layout of child elements.
    ''' Canvas event processing will only trigger on the parent level.
    ''' Tooltips can be responded to by all Parent and Child objects.
    ''' </remarks>
    Public Overridable Property Parent() As IGH_Attributes Implements IGH_Attributes.Parent
      Get
        Return (runtime_parent)
      End Get
      Set(ByVal value As IGH_Attributes)
        runtime_parent = value
      End Set
    End Property
#End Region

    Public Overridable ReadOnly Property PathName() As String Implements IGH_Attributes.PathName
      Get
        Return Owner.NickName
      End Get
    End Property
    ''' <summary>
    ''' Gets the Instance Guid of the Owner of this attributes.
    ''' A Param, Component or ObjectAttribute of the same Owner 
    ''' should have same InstanceGuids.
    ''' </summary>
    Public ReadOnly Property InstanceGuid() As System.Guid Implements IGH_Attributes.InstanceGuid
      Get
        Return Owner.InstanceGuid
      End Get
    End Property
    ''' <summary>
    ''' All attribute objects contained within a chain will have their UUIDs changed.
    ''' </summary>
    ''' <remarks>
    ''' This method is called when a document object is copy/pasted. Duplicate UUIDs in
    ''' a document are illegal.
    ''' </remarks>
    Public Sub NewInstanceGuid() Implements IGH_Attributes.NewInstanceGuid
      Owner.NewInstanceGuid()
    End Sub
    ''' <summary>
    ''' All attribute objects conatined within a chain will have their UUID set to the overriding value.
    ''' </summary>
    ''' <remarks>
    ''' This method is called when a document object that was copy/pasted is
    ''' redoed. Zero UUIDs in a document are illegal.
    ''' </remarks>
    Public Sub NewInstanceGuid(ByVal nUUID As System.Guid) Implements IGH_Attributes.NewInstanceGuid
      Owner.NewInstanceGuid(nUUID)
    End Sub
    ''' <summary>
    ''' Appends the current object to the selection chain. Use this function when dealing with multi-grouped object types.
    ''' </summary>
    Public Overridable Sub AppendToAttributeTree(ByVal atts As System.Collections.Generic.List(Of IGH_Attributes)) Implements IGH_Attributes.AppendToAttributeTree
      atts.Add(Me)
    End Sub
    ''' <summary>
    ''' Gets or sets a value indicating whether this attribute object is selected on the canvas.
    ''' </summary>
    Public Overridable Property Selected() As Boolean Implements IGH_Attributes.Selected
      Get
        ' Selection is stored only on the top-level object. Children read and write through it, so
        ' a whole chain is selected as one.
        If (IsTopLevel) Then
          Return m_selected
        Else
          Return GetTopLevel.Selected
        End If
      End Get
      Set(ByVal Value As Boolean)
        If (IsTopLevel) Then
          m_selected = Value
        Else
          GetTopLevel.Selected = Value
        End If
      End Set
    End Property
#End Region

#Region "public methods (I/O)"
    Public Overridable Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements IGH_Attributes.Write
      ' These keys must stay in step with the keys read in Read.
      writer.SetDrawingRectangleF("BBox", m_boundingbox)
      writer.SetDrawingRectangleF("ObjectBox", m_contentbox)
      writer.SetDrawingPointF("Pivot", m_pivot)
      writer.SetBoolean("Selected", Me.Selected)
      Return True
    End Function

    Public Overridable Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements IGH_Attributes.Read
      ' The "Extents" and "Contents" keys are read as a fallback when the current keys are absent.
      If Not reader.TryGetDrawingRectangleF("BBox", m_boundingbox) Then
        reader.TryGetDrawingRectangleF("Extents", m_boundingbox)
      End If
      If Not reader.TryGetDrawingRectangleF("ObjectBox", m_contentbox) Then
        reader.TryGetDrawingRectangleF("Contents", m_contentbox)
      End If
      ' Pivot and Selected have no fallback keys. Selected goes straight into the field, bypassing
      ' the Selected property.
      m_pivot = reader.GetDrawingPointF("Pivot")
      m_selected = reader.GetBoolean("Selected")

      ' Loaded boxes are treated as stale, so the next render runs Layout again.
      ExpireLayout()
      Return True
    End Function

#End Region

#Region "drawing methods"
    ''' <summary>
    ''' Performs Layout and Render_CreateUIObjects before passing off rendering to Render_Internal.
    ''' </summary>
    ''' <param name="iCanvas">styling canvas</param>
    ''' <param name="iChannel">display mode</param>
    Public Overloads Sub Render(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel) Implements IGH_Attributes.Render
      ' Layout and UI object creation run only on the First channel, before any channel is drawn.
      ' Render_Internal on later channels relies on them being current.
      If iChannel = GH_CanvasChannel.First Then
        Layout()
        Render_CreateUIObjects(iCanvas)
      End If
      Render_Internal(iCanvas, iChannel)
    End Sub

    ''' <summary>
    ''' All objects that support rendering of UI elements in the Canvas should create those objects here. 
    ''' Render_CreateUIObjects should never be called explicitly by the derived type. For UI creation use Render_Internal.
    ''' </summary>
    ''' <param name="iCanvas"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub Render_CreateUIObjects(ByVal iCanvas As GH_Canvas)

    End Sub

    ''' <summary>
    ''' All derived types should override this method if they are to be rendered on the canvas.
    ''' </summary>
    Protected Overridable Sub Render_Internal(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel)
      ' Fallback drawing of a crossed box, filled when selected, so a type that doesn't override
      ' this still shows up.
      If iChannel = GH_CanvasChannel.Objects Then
        Dim Stroke As New Pen(Color.Black, 1.0F)
        Stroke.DashPattern = New Single() {4.0F, 2.0F}
        Dim Fill As Brush = Brushes.White
        If Me.Selected Then Fill = Brushes.YellowGreen

        Dim G As Graphics = iCanvas.Graphics
        ' No antialiasing, so the one-pixel lines stay sharp.
        G.SmoothingMode = Drawing2D.SmoothingMode.None
        G.FillRectangle(Fill, Me.m_boundingbox)
        G.DrawLine(Stroke, m_boundingbox.Left, m_boundingbox.Top, _
                            m_boundingbox.Right, m_boundingbox.Bottom)
        G.DrawLine(Stroke, m_boundingbox.Left, m_boundingbox.Bottom, _
                            m_boundingbox.Right, m_boundingbox.Top)
        G.DrawRectangle(Pens.Black, GH_Convert.ToRectangle(Me.m_boundingbox))
        Stroke.Dispose()
      End If
    End Sub

    ''' <summary>
    ''' "application" defers to the global DrawObjectIcons setting, "icon" always draws icons, and
    ''' any other mode draws text.
    ''' </summary>
    Protected Shared Function IsIconMode(ByVal mode As GH_IconDisplayMode) As Boolean
      Select Case mode
        Case GH_IconDisplayMode.application : Return GH_DocumentObject.DrawObjectIcons
        Case GH_IconDisplayMode.icon : Return True
        Case Else : Return False
      End Select
    End Function

    Protected Sub RenderConnections(ByVal painter As GH_Painter, ByVal sources As IList(Of IGH_Param), ByVal style As GH_ParamWireDisplay)
      Dim show_sel As Boolean = False
      ' Wires are drawn in full when this object is selected, when the style is default, or when
      ' any source's top-level object is selected. Otherwise the style chooses between faint and
      ' hidden.
      If Selected Then show_sel = True
      If style = GH_ParamWireDisplay.default Then show_sel = True
      If Not show_sel Then
        For Each source As IGH_Param In sources
          If source.Attributes.GetTopLevel.Selected Then show_sel = True : Exit For
        Next
      End If
      If show_sel Then
        ' With FancyWires, each wire's type comes from its source's volatile data; otherwise every
        ' wire is generic.
        If (GH_Painter.FancyWires) Then
          Dim wt As GH_WireType
          For Each source As IGH_Param In sources
            wt = GH_Painter.DetermineWireType(source.VolatileData)
            painter.DrawConnection(InputGrip, source.Attributes.OutputGrip, GH_WireDirection.left, GH_WireDirection.right, Selected, source.Attributes.Selected, wt)
          Next
        Else
          For Each source As IGH_Param In sources
            painter.DrawConnection(InputGrip, source.Attributes.OutputGrip, GH_WireDirection.left, GH_WireDirection.right, Selected, source.Attributes.Selected, GH_WireType.generic)
          Next
        End If
      ElseIf style = GH_ParamWireDisplay.faint Then
        For Each source As IGH_Param In sources
          painter.DrawConnection(InputGrip, source.Attributes.OutputGrip, GH_WireDirection.left, GH_WireDirection.right, Selected, source.Attributes.Selected, GH_WireType.faint)
        Next
      ElseIf style = GH_ParamWireDisplay.hidden Then
        ' Elements(0) is the M11 entry of the current transform, used here as the zoom factor. At
        ' 0.55 or below, hidden wires draw nothing.
        Dim scale As Single = painter.Graphics.Transform.Elements(0)
        If (scale > 0.55F) Then
          Dim ipt As Point = GH_Convert.ToPoint(InputGrip)
          Dim col As Integer = GH_GraphicsUtil.BlendByte(0.5, 1.0, 0, 80, scale)

          Dim initR As Integer = 6 'Scale nicer when tweaking these values.
          Dim deltR As Integer = 3
          ' Four rings of radius 6, 9, 12 and 15 around the input grip. For example, i = 3 gives a
          ' 30 by 30 rectangle centred on the grip. The vertical bell gradient makes each ring
          ' darkest halfway down its height.
          For i As Integer = 0 To 3
            Dim rad As Integer = initR + deltR * i
            Dim brect As New Rectangle((ipt.X - rad), (ipt.Y - rad), 2 * rad, 2 * rad)
            Dim bbrush As New LinearGradientBrush(brect, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(col, 0, 0, 0), LinearGradientMode.Vertical)
            bbrush.WrapMode = WrapMode.TileFlipXY
            bbrush.SetSigmaBellShape(0.5F)
            Dim bpen As New Pen(bbrush, 1.0F)
            painter.Graphics.DrawEllipse(bpen, brect)
            bpen.Dispose()
            bbrush.Dispose()
          Next
        End If
      End If
    End Sub
#End Region

#Region "object response"
    ''' <summary>
    ''' All responders ignore by default, so the canvas passes events on; derived types override
    ''' only the ones they handle.
    ''' </summary>
    Public Overridable Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As Windows.Forms.KeyEventArgs) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToKeyDown
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As Windows.Forms.KeyEventArgs) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToKeyUp
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseDown
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseMove
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseUp
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseDoubleClick
      Return GH_ObjectResponse.Ignore
    End Function
#End Region


#Region "current interface members"
    ''' <summary>
    ''' The document object these attributes belong to.
    ''' </summary>
    Public MustOverride ReadOnly Property Owner() As IGH_DocumentObject
    Public ReadOnly Property DocObject() As IGH_DocumentObject Implements IGH_Attributes.DocObject
      Get
        Return Owner
      End Get
    End Property

    Private Function IsPickRegion(ByVal point As PointF) As Boolean Implements IGH_Attributes.IsPickRegion
      Return IsPickPoint(point)
    End Function
    Private Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean Implements IGH_Attributes.IsPickRegion
      Return IsPickPoint(box, method)
    End Function
    Private Function IsMenuRegion(ByVal point As PointF) As Boolean Implements IGH_Attributes.IsMenuRegion
      Return IsMenuPoint(point)
    End Function
    Private Function IsTooltipRegion(ByVal point As PointF) As Boolean Implements IGH_TooltipAwareObject.IsTooltipRegion
      Return IsTtipPoint(point)
    End Function
    Private Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs) Implements IGH_TooltipAwareObject.SetupTooltip
      e.Title = PathName
      e.Text = Owner.Description
      e.Description = Owner.InstanceDescription
      e.Icon = Owner.Icon_24x24
    End Sub
    Private Sub PerformLayout() Implements IGH_Attributes.PerformLayout
      Layout()
    End Sub
    Private Sub RenderToCanvas(ByVal canvas As GH_Canvas, ByVal channel As GH_CanvasChannel) Implements IGH_Attributes.RenderToCanvas
      Render(canvas, channel)
    End Sub
    Public Overridable Function InvalidateCanvas(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Boolean Implements IGH_Attributes.InvalidateCanvas
      Return False
    End Function
#End Region
  End Class
End Namespace
