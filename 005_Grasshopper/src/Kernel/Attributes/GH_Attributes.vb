Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Attributes
  ''' <summary>
  ''' Base of the canvas attributes of a document object of type T: its place (pivot and bounds),
  ''' its selection, its layout, its drawing and its answers to mouse and keyboard.
  ''' </summary>
  Public MustInherit Class GH_Attributes(Of T As IGH_DocumentObject)
    Implements IGH_Attributes

    ''' <summary>
    ''' Set once by the constructor and never reassigned here; identity, nickname, description and
    ''' icon are all read through it, so the owner must not be Nothing.
    ''' </summary>
    Protected m_owner As T
    ''' <summary>
    ''' Nothing marks these attributes as top-level, which decides how GetTopLevel, PathName and
    ''' Selected answer.
    ''' </summary>
    Private m_parent As IGH_Attributes
    Protected m_pivot As PointF
    Protected m_bounds As RectangleF
    Private m_contentBox As RectangleF
    ''' <summary>
    ''' Read by the Selected getter only while there is no parent. A child forwards selection to its
    ''' top level, but Read still stores into its own copy.
    ''' </summary>
    Protected m_selected As Boolean
    ''' <summary>
    ''' Starts True, so the first PerformLayout (and thus the first RenderToCanvas on the First
    ''' channel) runs Layout before anything is drawn.
    ''' </summary>
    Private m_layoutExpired As Boolean = True

    Public Sub New(ByVal owner As T)
      m_owner = owner
    End Sub

#Region "Owner and tree"
    Public ReadOnly Property Owner As T
      Get
        Return m_owner
      End Get
    End Property

    Public ReadOnly Property DocObject As IGH_DocumentObject Implements IGH_Attributes.DocObject
      Get
        Return m_owner
      End Get
    End Property

    Public Overridable Property Parent As IGH_Attributes Implements IGH_Attributes.Parent
      Get
        Return m_parent
      End Get
      Set(ByVal value As IGH_Attributes)
        m_parent = value
      End Set
    End Property

    Public ReadOnly Property IsTopLevel As Boolean Implements IGH_Attributes.IsTopLevel
      Get
        Return m_parent Is Nothing
      End Get
    End Property

    Public ReadOnly Property GetTopLevel As IGH_Attributes Implements IGH_Attributes.GetTopLevel
      Get
        ' Walks up one parent at a time until one has no parent; that one is returned.
        If m_parent Is Nothing Then Return Me
        Return m_parent.GetTopLevel
      End Get
    End Property

    Public Overridable ReadOnly Property PathName As String Implements IGH_Attributes.PathName
      Get
        ' Example: owner nickname "Pt" under a top-level parent whose path is "Cmp" gives
        ' "Cmp\Pt"; a top-level owner gives just "Pt".
        If m_parent Is Nothing Then Return m_owner.NickName
        Return m_parent.PathName & "\" & m_owner.NickName
      End Get
    End Property

    Public ReadOnly Property InstanceGuid As Guid Implements IGH_Attributes.InstanceGuid
      Get
        Return m_owner.InstanceGuid
      End Get
    End Property

    Public Sub NewInstanceGuid() Implements IGH_Attributes.NewInstanceGuid
      m_owner.NewInstanceGuid()
    End Sub

    Public Sub NewInstanceGuid(ByVal newID As Guid) Implements IGH_Attributes.NewInstanceGuid
      m_owner.NewInstanceGuid(newID)
    End Sub

    ''' <summary>
    ''' The default adds only these attributes. An override can add child attributes as well.
    ''' </summary>
    Public Overridable Sub AppendToAttributeTree(ByVal attributes As List(Of IGH_Attributes)) Implements IGH_Attributes.AppendToAttributeTree
      attributes.Add(Me)
    End Sub

    ''' <summary>
    ''' Selection lives on the top-level attributes; children read and write through them.
    ''' </summary>
    Public Overridable Property Selected As Boolean Implements IGH_Attributes.Selected
      Get
        ' A child has no selection of its own. It reports the top level's state, so all attributes
        ' under one top level read the same value.
        If m_parent Is Nothing Then Return m_selected
        Return GetTopLevel.Selected
      End Get
      Set(ByVal value As Boolean)
        If m_parent Is Nothing Then
          m_selected = value
        Else
          ' Setting Selected on any child changes what every other attribute under the same top
          ' level reports.
          GetTopLevel.Selected = value
        End If
      End Set
    End Property
#End Region

#Region "Shape"
    Public Overridable Property Pivot As PointF Implements IGH_Attributes.Pivot
      Get
        Return m_pivot
      End Get
      Set(ByVal value As PointF)
        m_pivot = value
      End Set
    End Property

    Public Overridable Property Bounds As RectangleF Implements IGH_Attributes.Bounds
      Get
        Return m_bounds
      End Get
      Set(ByVal value As RectangleF)
        m_bounds = value
      End Set
    End Property

    Public Overridable Property ContentBox As RectangleF Implements IGH_Attributes.ContentBox
      Get
        Return m_contentBox
      End Get
      Set(ByVal value As RectangleF)
        m_contentBox = value
      End Set
    End Property

    Public Overridable ReadOnly Property BalloonBox As Rectangle Implements IGH_Attributes.BalloonBox
      Get
        ' By default there is no balloon area; an empty rectangle is returned.
        Return Rectangle.Empty
      End Get
    End Property

    ''' <summary>Whether runtime messages of the owner may be drawn as a balloon above these attributes.</summary>
    Public Overridable ReadOnly Property AllowMessageBalloon As Boolean Implements IGH_Attributes.AllowMessageBalloon
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property HasInputGrip As Boolean Implements IGH_Attributes.HasInputGrip
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property HasOutputGrip As Boolean Implements IGH_Attributes.HasOutputGrip
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property InputGrip As PointF Implements IGH_Attributes.InputGrip
      Get
        ' Midpoint of the left edge. Example: Bounds at (10,20) sized 100×40 gives (10,40).
        ' OutputGrip gives (110,40) for the same box.
        Return New PointF(Bounds.Left, 0.5F * (Bounds.Top + Bounds.Bottom))
      End Get
    End Property

    Public Overridable ReadOnly Property OutputGrip As PointF Implements IGH_Attributes.OutputGrip
      Get
        Return New PointF(Bounds.Right, 0.5F * (Bounds.Top + Bounds.Bottom))
      End Get
    End Property
#End Region

#Region "Picking"
    Public Overridable Function IsPickRegion(ByVal point As PointF) As Boolean Implements IGH_Attributes.IsPickRegion
      Return Bounds.Contains(point)
    End Function

    Public Overridable Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean Implements IGH_Attributes.IsPickRegion
      ' Window picks only when the whole Bounds lies inside the box; Crossing picks on any
      ' overlap; any other method never picks.
      Select Case method
        Case GH_PickBox.Window : Return box.Contains(Bounds)
        Case GH_PickBox.Crossing : Return box.IntersectsWith(Bounds)
        Case Else : Return False
      End Select
    End Function

    Public Overridable Function IsMenuRegion(ByVal point As PointF) As Boolean Implements IGH_Attributes.IsMenuRegion
      Return Bounds.Contains(point)
    End Function

    Public Overridable Function IsTooltipRegion(ByVal point As PointF) As Boolean Implements IGH_TooltipAwareObject.IsTooltipRegion
      Return Bounds.Contains(point)
    End Function

    ''' <summary>
    ''' These private interface members forward to the overridable public ones, so an override of
    ''' IsPickRegion, IsMenuRegion or IsTooltipRegion also changes what callers through the
    ''' interface get.
    ''' </summary>
    Private Function IsPickPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsPickPoint
      Return IsPickRegion(pt)
    End Function

    Private Function IsPickPoint(ByVal rec As RectangleF, ByVal method As GH_PickBox) As Boolean Implements IGH_Attributes.IsPickPoint
      Return IsPickRegion(rec, method)
    End Function

    Private Function IsMenuPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsMenuPoint
      Return IsMenuRegion(pt)
    End Function

    Private Function IsTtipPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsTtipPoint
      Return IsTooltipRegion(pt)
    End Function
#End Region

#Region "Tooltips"
    Public Overridable ReadOnly Property TooltipEnabled As Boolean Implements IGH_TooltipAwareObject.TooltipEnabled
      Get
        Return True
      End Get
    End Property

    Public Overridable Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs) Implements IGH_TooltipAwareObject.SetupTooltip
      e.Title = PathName
      e.Text = m_owner.Description
      e.Description = m_owner.InstanceDescription
      e.Icon = m_owner.Icon_24x24
      ' Only parameters get a type in the title. Example: a list-access param "C" of type "Curve"
      ' at top level shows "C (Curve[…])", tree access shows "C (Curve{…;…;…})", item access "C
      ' (Curve)".
      Dim param As IGH_Param = TryCast(m_owner, IGH_Param)
      If param IsNot Nothing Then
        Dim typeName As String = param.TypeName
        If param.Access = GH_ParamAccess.list Then typeName &= "[…]"
        If param.Access = GH_ParamAccess.tree Then typeName &= "{…;…;…}"
        e.Title = String.Format("{0} ({1})", PathName, typeName)
      End If
    End Sub

    Private Function TooltipSetup(ByVal tooltip As IGH_Tooltip, ByVal canvas_location As PointF) As Boolean Implements IGH_Attributes.TooltipSetup
      ' Always False here, so tooltips are set up through SetupTooltip instead.
      Return False
    End Function
#End Region

#Region "Layout and drawing"
    Public Overridable Sub ExpireLayout() Implements IGH_Attributes.ExpireLayout
      m_layoutExpired = True
    End Sub

    ''' <summary>
    ''' Lays out again only when the layout was expired.
    ''' </summary>
    Public Sub PerformLayout() Implements IGH_Attributes.PerformLayout
      ' The flag is cleared only after Layout returns. If Layout throws, the layout stays expired
      ' and the next call tries again.
      If Not m_layoutExpired Then Return
      Layout()
      m_layoutExpired = False
    End Sub

    ''' <summary>
    ''' By default the box keeps its size and follows the pivot, its top left corner on it.
    ''' </summary>
    Protected Overridable Sub Layout()
      ' Example: pivot (50,60) and bounds sized 80×30 give bounds (50,60,80,30), whatever the old
      ' location was.
      Bounds = New RectangleF(Pivot, Bounds.Size)
    End Sub

    Public Sub RenderToCanvas(ByVal canvas As GH_Canvas, ByVal channel As GH_CanvasChannel) Implements IGH_Attributes.RenderToCanvas
      ' Layout and preparation run once per redraw pass, on the First channel. Later channels draw
      ' with those bounds, while Render is called for every channel.
      If channel = GH_CanvasChannel.First Then
        PerformLayout()
        PrepareForRender(canvas)
      End If
      Render(canvas, canvas.Graphics, channel)
    End Sub

    Private Sub Render(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel) Implements IGH_Attributes.Render
      ' The interface entry point goes through RenderToCanvas, so it gets the same layout step on
      ' the First channel.
      RenderToCanvas(iCanvas, iChannel)
    End Sub

    Protected Overridable Sub PrepareForRender(ByVal canvas As GH_Canvas)
    End Sub

    Protected Overridable Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
    End Sub

    Public Overridable Function InvalidateCanvas(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Boolean Implements IGH_Attributes.InvalidateCanvas
      Return False
    End Function

    ''' <summary>
    ''' Draws the wires coming into this object's input grip from the given sources, in the given
    ''' display style.
    ''' </summary>
    Protected Sub RenderIncomingWires(ByVal painter As GH_Painter, ByVal sources As IEnumerable(Of IGH_Param), ByVal style As GH_ParamWireDisplay)
      ' Wires are drawn full when this object is selected, when the style is default, or when any
      ' source's top-level attributes are selected. Otherwise faint style draws them faint and any
      ' other style draws none.
      Dim full As Boolean = Selected OrElse style = GH_ParamWireDisplay.default
      If Not full Then
        For Each source As IGH_Param In sources
          If source.Attributes.GetTopLevel.Selected Then full = True : Exit For
        Next
      End If
      For Each source As IGH_Param In sources
        If full Then
          ' A full wire takes its type from the source's volatile data, so the data's structure
          ' changes its look.
          painter.DrawConnection(InputGrip, source.Attributes.OutputGrip, GH_WireDirection.left, GH_WireDirection.right, Selected, source.Attributes.Selected, GH_Painter.DetermineWireType(source.VolatileData))
        ElseIf style = GH_ParamWireDisplay.faint Then
          painter.DrawConnection(InputGrip, source.Attributes.OutputGrip, GH_WireDirection.left, GH_WireDirection.right, Selected, source.Attributes.Selected, GH_WireType.faint)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Picks a shape by its outline: a window box must hold the whole path; a crossing box must
    ''' hold it or touch its outline, widened by tolerance.
    ''' </summary>
    Public Shared Function SolvePathBoxPick(ByVal path As GraphicsPath, ByVal box As RectangleF, ByVal tolerance As Single, ByVal method As GH_PickBox) As Boolean
      ' A missing path is never picked. A path whose bounds lie wholly in the box is picked for
      ' either method, and Window stops there.
      If path Is Nothing Then Return False
      Dim extents As RectangleF = path.GetBounds()
      If box.Contains(extents) Then Return True
      If method <> GH_PickBox.Crossing Then Return False
      ' A quick test on the extents grown by tolerance rejects far boxes before the costlier
      ' outline widening.
      If Not RectangleF.Inflate(extents, tolerance, tolerance).IntersectsWith(box) Then Return False
      ' Widen changes the path it is called on, so a clone is widened and the caller's path is
      ' left as it was. The pen is at least 0.01 wide, so zero or negative tolerance still gives a
      ' thin outline.
      Using outline As GraphicsPath = DirectCast(path.Clone(), GraphicsPath), pen As New Pen(Color.Black, Math.Max(tolerance, 0.01F))
        outline.Widen(pen)
        Using region As New Region(outline)
          region.Intersect(box)
          Using identity As New Matrix()
            ' Any scan rectangle means the widened outline and the box share area. The identity
            ' matrix keeps the scans in the path's own coordinates.
            Return region.GetRegionScans(identity).Length > 0
          End Using
        End Using
      End Using
    End Function

    Protected Shared Function IsIconMode(ByVal mode As GH_IconDisplayMode) As Boolean
      ' Application mode follows the global DrawObjectIcons setting; icon mode always draws icons;
      ' any other mode draws none.
      Select Case mode
        Case GH_IconDisplayMode.application : Return GH_DocumentObject.DrawObjectIcons
        Case GH_IconDisplayMode.icon : Return True
        Case Else : Return False
      End Select
    End Function
#End Region

#Region "Responses"
    Public Overridable Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToMouseDown
      ' By default every mouse and key event is ignored. Derived attributes override only the
      ' responses they need.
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

    Public Overridable Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As KeyEventArgs) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToKeyDown
      Return GH_ObjectResponse.Ignore
    End Function

    Public Overridable Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As KeyEventArgs) As GH_ObjectResponse Implements IGH_ResponsiveObject.RespondToKeyUp
      Return GH_ObjectResponse.Ignore
    End Function
#End Region

#Region "Serialization"
    Public Overridable Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' Written through the overridable properties, so a child writes its top level's selection
      ' and overrides of Pivot or Bounds decide what is stored.
      writer.SetDrawingPointF("Pivot", Pivot)
      writer.SetDrawingRectangleF("Bounds", Bounds)
      writer.SetBoolean("Selected", Selected)
      Return True
    End Function

    Public Overridable Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' Bounds is written but not read back. Pivot and selection go straight into the fields,
      ' which skips the property setters and the forwarding to the top level.
      Dim pivot As PointF
      If reader.TryGetDrawingPointF("Pivot", pivot) Then m_pivot = pivot
      Dim selected As Boolean
      If reader.TryGetBoolean("Selected", selected) Then m_selected = selected
      ' Expiring here makes the next PerformLayout rebuild Bounds from the restored pivot.
      ExpireLayout()
      Return True
    End Function
#End Region

  End Class
End Namespace
