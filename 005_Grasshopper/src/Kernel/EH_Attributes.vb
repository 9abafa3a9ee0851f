' Abstract base for an object's on-canvas attributes: pivot, content box, bounding box, selection
' and enabled flags, and a parent link. Layout is lazy. ExpireLayout marks it stale, and Layout
' runs the subclass's Layout_Internal only while it is stale. Render calls Layout on the First
' channel before any drawing. Selection and enabled state live on the top-level attributes, and
' child attributes forward reads and writes up the Parent chain. The bounding box drives grips,
' picking and default drawing, while the content box drives menu and tooltip hit tests.
Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel
Partial Public MustInherit Class EH_Attributes
  Implements IEH_Attributes

  '==============================================================================================================================================================
  #Region " Fields "

  '============================================================= INHERITABLE
  Protected runtime_parent As IEH_Attributes

  Protected m_pivot As PointF
  Protected m_contentbox As RectangleF
  ''' <summary>
  ''' The bounding box positions the wire grips and is used for picking and drawing; the content box
  ''' answers menu and tooltip hit tests.
  ''' </summary>
  Protected m_boundingbox As RectangleF

  ''' <summary>
  ''' Starts True, so the first call to Layout always runs Layout_Internal.
  ''' </summary>
  Private m_layout_expired As Boolean = True
  ''' <summary>
  ''' These two flags are only consulted on top-level attributes; non-top-level instances route
  ''' through GetTopLevel.
  ''' </summary>
  Protected m_selected As Boolean = False
  Protected m_enabled As Boolean = True

  #End Region

  '==============================================================================================================================================================
  #Region " Unique constructors "
  Protected Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' Copies the boxes, pivot, flags and parent, but not the layout-expired flag, which the target
  ''' keeps as it was.
  ''' </summary>
  Protected Sub CopyDefaultData(ByVal iOther As EH_Attributes)
    Me.m_boundingbox = iOther.m_boundingbox
    Me.m_contentbox = iOther.m_contentbox
    Me.m_pivot = iOther.m_pivot
    Me.m_enabled = iOther.m_enabled
    Me.m_selected = iOther.m_selected
    Me.runtime_parent = iOther.runtime_parent
  End Sub

  Public MustOverride Function Duplicate() As IEH_Attributes Implements IEH_Attributes.Duplicate

  #End Region
  #Region " Standard item methods "

  Public Overridable ReadOnly Property HasInputGrip() As Boolean Implements IEH_Attributes.HasInputGrip
    Get
      Return True
    End Get
  End Property
  Public Overridable ReadOnly Property HasOutputGrip() As Boolean Implements IEH_Attributes.HasOutputGrip
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' The grip sits on the left edge at the vertical middle. A box with Top 10 and Bottom 30 puts
  ''' the grip at Y 20.
  ''' </summary>
  Public Overridable ReadOnly Property InputGrip() As PointF Implements IEH_Attributes.InputGrip
    Get
      Dim pp As New PointF
      pp.X = m_boundingbox.Left
      pp.Y = 0.5! * (m_boundingbox.Top + m_boundingbox.Bottom)
      Return pp
    End Get
  End Property
  Public Overridable ReadOnly Property OutputGrip() As PointF Implements IEH_Attributes.OutputGrip
    Get
      Dim pp As New PointF
      pp.X = m_boundingbox.Right
      pp.Y = 0.5! * (m_boundingbox.Top + m_boundingbox.Bottom)
      Return pp
    End Get
  End Property

  Public Overridable Property Pivot() As PointF Implements IEH_Attributes.Pivot
    Get
      Return m_pivot
    End Get
    Set(ByVal value As PointF)
      m_pivot = value
    End Set
  End Property

  Public Overridable Property ContentBox() As RectangleF Implements IEH_Attributes.ContentBox
    Get
      Return m_contentbox
    End Get
    Set(ByVal value As RectangleF)
      m_contentbox = value
    End Set
  End Property
  Public Overridable Property BoundingBox() As RectangleF Implements IEH_Attributes.BoundingBox
    Get
      Return m_boundingbox
    End Get
    Set(ByVal value As RectangleF)
      m_boundingbox = value
    End Set
  End Property

  Public Overridable Function IsPickPoint(ByVal pt As PointF) As Boolean Implements IEH_Attributes.IsPickPoint
    Return m_boundingbox.Contains(pt)
  End Function
  ''' <summary>
  ''' Window requires the box to lie wholly inside rec, while Crossing accepts any overlap. Any
  ''' other method reaches the end of the function and returns the default False.
  ''' </summary>
  Public Overridable Function IsPickPoint(ByVal rec As RectangleF, ByVal method As EH_PickBox) As Boolean Implements IEH_Attributes.IsPickPoint
    Select Case method
      Case EH_PickBox.Window
        Return rec.Contains(m_boundingbox)
      Case EH_PickBox.Crossing
        Return rec.IntersectsWith(m_boundingbox)
    End Select
  End Function
  Public Overridable Function IsMenuPoint(ByVal pt As System.Drawing.PointF) As Boolean Implements IEH_Attributes.IsMenuPoint
    Return m_contentbox.Contains(pt)
  End Function
  Public Overridable Function IsTtipPoint(ByVal pt As PointF) As Boolean Implements IEH_TooltipAwareObject.IsTtipPoint
    Return m_contentbox.Contains(pt)
  End Function
  Public Overridable ReadOnly Property TooltipEnabled() As Boolean Implements IEH_Attributes.TooltipEnabled
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' The title is the path name plus, for parameters, the type name with an access suffix. A list
  ''' parameter "x" of type "Number" gives "x (Number[…])". The block is cleared when it repeats the
  ''' description text.
  ''' </summary>
  Public Overridable Function TooltipSetup(ByRef tooltip_title As String, ByRef tooltip_text As String, ByRef tooltip_block As String, ByRef tooltip_icon As System.Drawing.Bitmap, ByVal canvas_location As PointF) As Boolean Implements IEH_TooltipAwareObject.TooltipSetup
    tooltip_title = Me.PathName
    tooltip_text = Me.Owner.Description
    tooltip_block = Me.Owner.InstanceDescription
    tooltip_icon = Me.Owner.Icon_24x24

    If (TypeOf Owner Is IEH_Param) Then
      Dim p As IEH_Param = DirectCast(Owner, IEH_Param)
      Dim sDesc As String = p.TypeName

      If (p.Access = EH_ParamAccess.list) Then sDesc &= "[…]"
      If (p.Access = EH_ParamAccess.tree) Then sDesc &= "{…;…;…}"

      tooltip_title = String.Format("{0} ({1})", PathName, sDesc)
    End If

    If (tooltip_text = tooltip_block) Then tooltip_block = Nothing

    Return True
  End Function

  Public Sub ExpireLayout() Implements IEH_Attributes.ExpireLayout
    m_layout_expired = True
    ExpireLayout_Internal()
  End Sub
  Protected Overridable Sub ExpireLayout_Internal()
    ' Possible child-class expire routine...
  End Sub
  ''' <summary>
  ''' Does nothing while the layout is valid. The flag is cleared only after Layout_Internal
  ''' returns, so an exception in Layout_Internal leaves the layout expired.
  ''' </summary>
  Public Sub Layout() Implements IEH_Attributes.Layout
    If Not (m_layout_expired) Then Exit Sub
    Layout_Internal()
    m_layout_expired = False
  End Sub
  Protected MustOverride Sub Layout_Internal()

#End Region '================================================================================================================================================
#Region " Hierarchy methods "

  Public Overridable ReadOnly Property IsTopLevel() As Boolean Implements IEH_Attributes.IsTopLevel
    Get
      Return (Parent Is Nothing)
    End Get
  End Property
  ''' <summary>
  ''' Recurses up the Parent chain until it reaches attributes without a parent; a cycle in that
  ''' chain would never terminate.
  ''' </summary>
  Public Overridable ReadOnly Property GetTopLevel() As IEH_Attributes Implements IEH_Attributes.GetTopLevel
    Get
      If Me.IsTopLevel Then Return Me
      Return Parent.GetTopLevel
    End Get
  End Property
  Public Overridable Property Parent() As IEH_Attributes Implements IEH_Attributes.Parent
    Get
      Return runtime_parent
    End Get
    Set(ByVal value As IEH_Attributes)
      runtime_parent = value
    End Set
  End Property

#End Region
#Region " IEH_Attributes implementation "

  Public Overridable ReadOnly Property PathName() As String Implements IEH_Attributes.PathName
    Get
      Return Owner.NickName
    End Get
  End Property

  Public ReadOnly Property InstanceGuid() As Guid Implements IEH_Attributes.InstanceGuid
    Get
      Return Owner.InstanceGuid
    End Get
  End Property
  Public Sub NewInstanceGuid() Implements IEH_Attributes.NewInstanceGuid
    DirectCast(Owner, IEH_InstanceDescription).NewInstanceGuid()
  End Sub
  Public Sub NewInstanceGuid(ByVal nUUID As Guid) Implements IEH_Attributes.NewInstanceGuid
    DirectCast(Owner, IEH_InstanceDescription).NewInstanceGuid(nUUID)
  End Sub

  Public Overridable Sub AppendToAttributeTree(ByVal aList As System.Collections.Generic.List(Of IEH_Attributes)) Implements IEH_Attributes.AppendToAttributeTree
    aList.Add(Me)
  End Sub

  ''' <summary>
  ''' Both the getter and the setter work on the top-level attributes, so selecting any child
  ''' selects the whole object.
  ''' </summary>
  Public Overridable Property Selected() As Boolean Implements IEH_Attributes.Selected
    Get
      If (IsTopLevel) Then Return m_selected
      Return GetTopLevel.Selected
    End Get
    Set(ByVal value As Boolean)
      If (IsTopLevel) Then
        m_selected = value
      Else
        GetTopLevel.Selected = value
      End If
    End Set
  End Property
  Public Overridable Property Enabled() As Boolean Implements IEH_Attributes.Enabled
    Get
      If (IsTopLevel) Then Return m_enabled
      Return GetTopLevel.Enabled
    End Get
    Set(ByVal value As Boolean)
      If (IsTopLevel) Then
        m_enabled = value
      Else
        GetTopLevel.Enabled = value
      End If
    End Set
  End Property
  ''' <summary>
  ''' Selected and Enabled are written through their properties, so child attributes store their
  ''' top-level object's state.
  ''' </summary>
  Public Overridable Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
    writer.SetDrawingRectangleF("BBox", Me.m_boundingbox)
    writer.SetDrawingRectangleF("ObjectBox", Me.m_contentbox)
    writer.SetDrawingPointF("Pivot", m_pivot)
    writer.SetBoolean("Selected", Me.Selected)
    writer.SetBoolean("Enabled", Me.Enabled)
    Return True
  End Function
  ''' <summary>
  ''' Each box is read from both its current and its legacy key. Because the reads run in order, a
  ''' found "BBox" overrides "Extents", and a found "Contents" overrides "ObjectBox".
  ''' </summary>
  Public Overridable Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
    'Legacy...
    reader.TryGetDrawingRectangleF("Extents", m_boundingbox)
    reader.TryGetDrawingRectangleF("BBox", m_boundingbox)
    reader.TryGetDrawingRectangleF("ObjectBox", m_contentbox)
    'Legacy...
    reader.TryGetDrawingRectangleF("Contents", m_contentbox)

    ' Pivot, Selected and Enabled are read with plain getters rather than Try variants, unlike the
    ' boxes above.
    m_pivot = reader.GetDrawingPointF("Pivot")
    m_selected = reader.GetBoolean("Selected")
    m_enabled = reader.GetBoolean("Enabled")
    ' Marks the layout stale so that the next Layout call rebuilds it from the loaded boxes.
    ExpireLayout()
    Return True
  End Function

  #End Region 'IEH_Attributes
  #Region " Rendering "

  ''' <summary>
  ''' Layout and UI-object creation happen only on the First channel, so later channels draw from an
  ''' up-to-date layout.
  ''' </summary>
  Public Sub Render(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel) Implements IEH_Attributes.Render
    If (iChannel = EH_CanvasChannel.First) Then
      Layout()
      Render_CreateUIObjects(iCanvas)
    End If

    Render_Internal(iCanvas, iChannel)
  End Sub
  Protected Overridable Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
    'Nothing to do here...
  End Sub
  ''' <summary>
  ''' The default drawing, on the Objects channel only, is a placeholder: a filled box with dashed
  ''' diagonals and a solid outline. The fill is white, or yellow-green when selected.
  ''' </summary>
  Protected Overridable Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
    If (iChannel = EH_CanvasChannel.Objects) Then
      Dim brFill As Brush = Nothing
      Dim pe As New Pen(Color.Black, 1)

      pe.DashStyle = Drawing2D.DashStyle.Dash
      brFill = Brushes.White
      If (Selected) Then brFill = Brushes.YellowGreen

      With iCanvas.Graphics
        .SmoothingMode = SmoothingMode.None
        .FillRectangle(brFill, m_boundingbox)
        .DrawLine(pe, m_boundingbox.Left, m_boundingbox.Top, m_boundingbox.Right, m_boundingbox.Bottom)
        .DrawLine(pe, m_boundingbox.Left, m_boundingbox.Bottom, m_boundingbox.Right, m_boundingbox.Top)
        .DrawRectangle(Pens.Black, EH_Convert.ToRectangle(m_boundingbox))
      End With

      pe.Dispose()
    End If
  End Sub
  ''' <summary>
  ''' Draws a wire from this object's input grip to each source's output grip, passing both
  ''' selection states.
  ''' </summary>
  Protected Sub RenderConnections(ByVal iPainter As EH_Painter, ByVal Sources As List(Of IEH_Param))
    ' With special wires on, EH_Painter.SpecialWireType derives the wire type and aggregate flag
    ' from each source's volatile data; otherwise every wire is a plain static, non-aggregate one.
    If EH_Painter.SpecialWires = True Then
      Dim m_wiretype As EH_ConnectionType = EH_ConnectionType.Static_Item
      Dim m_isaggregate As Boolean = False
      For Each m_param As IEH_Param In Sources
        EH_Painter.SpecialWireType(m_param.VolatileData, m_wiretype, m_isaggregate)
        iPainter.DrawConnection(Me.InputGrip, m_param.Attributes.OutputGrip, EH_WireDirection.Left, EH_WireDirection.Right, Me.Selected, m_param.Attributes.Selected, m_wiretype, m_isaggregate)
      Next
    Else
      For Each p As IEH_Param In Sources
        iPainter.DrawConnection(Me.InputGrip, p.Attributes.OutputGrip, EH_WireDirection.Left, EH_WireDirection.Right, Me.Selected, p.Attributes.Selected, EH_ConnectionType.Static_Generic, False)
      Next
    End If
  End Sub

#End Region
End Class
End Namespace
