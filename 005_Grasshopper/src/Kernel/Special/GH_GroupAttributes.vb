Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Attributes for a GH_Group. The outline and tag anchors are built lazily from the owner's
  ''' content boxes and cached until ExpireLayout or a change in those boxes.
  ''' </summary>
  Public Class GH_GroupAttributes
    Implements IGH_Attributes

#Region "Structures"

    Private ReadOnly _owner As GH_Group

    Private _selected As Boolean = False

    Private _outline As GraphicsPath
    Private _shapeCache As List(Of RectangleF)
    Private _topPoints As List(Of PointF)
    Private _bottomPoints As List(Of PointF)

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a new Group attributes container.
    ''' </summary>
    ''' <param name="owner">Owner object.</param>
    Public Sub New(owner As GH_Group)
      If owner Is Nothing Then Throw New ArgumentNullException("owner")
      _owner = owner
    End Sub
#End Region

#Region "IGH_Attributes Implementation"
    ''' <summary>
    ''' Group attributes are always top-level.
    ''' </summary>
    Public ReadOnly Property IsTopLevel As Boolean Implements IGH_Attributes.IsTopLevel
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property GetTopLevel As IGH_Attributes Implements IGH_Attributes.GetTopLevel
      Get
        Return Me
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this attribute's instance.
    ''' </summary>
    Public ReadOnly Property InstanceGuid As Guid Implements IGH_Attributes.InstanceGuid
      Get
        Return _owner.InstanceGuid
      End Get
    End Property
    Public Sub NewInstanceGuid() Implements IGH_Attributes.NewInstanceGuid
      _owner.NewInstanceGuid()
    End Sub
    Public Sub NewInstanceGuid(newId As Guid) Implements IGH_Attributes.NewInstanceGuid
      _owner.NewInstanceGuid(newId)
    End Sub

    ''' <summary>
    ''' Gets the document object capable of using this set of attributes.
    ''' </summary>
    Public ReadOnly Property DocObject As IGH_DocumentObject Implements IGH_Attributes.DocObject
      Get
        Return _owner
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the parent set of attributes. Setting the parent will always fail.
    ''' </summary>
    Public Property Parent As IGH_Attributes Implements IGH_Attributes.Parent
      Get
        Return Nothing
      End Get
      Set(value As IGH_Attributes)
        ' The assigned value is discarded. The getter always returns Nothing, so a group
        ' never has a parent.
        Tracing.Assert(New System.Guid("{56FE3E2D-5F82-4653-A14C-5C91D34BAC0F}"), _
                                "You cannot set the parent of a GH_GroupAttributes instance")
      End Set
    End Property

    ''' <summary>
    ''' Gets the path name of this attributes object.
    ''' </summary>
    Public ReadOnly Property PathName As String Implements IGH_Attributes.PathName
      Get
        ' A nickname equal to "Group" in any letter case gives the bare path name, avoiding "Group
        ' (Group)".
        If _owner.NickName.Equals("Group", StringComparison.OrdinalIgnoreCase) Then
          Return "Group"
        Else
          Return String.Format("Group ({0})", _owner.NickName)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets whether this object is selected on the Canvas.
    ''' </summary>
    Public Property Selected As Boolean Implements IGH_Attributes.Selected
      Get
        Return _selected
      End Get
      Set(value As Boolean)
        _selected = value
      End Set
    End Property

    ''' <summary>
    ''' Gets whether this object can display a tooltip.
    ''' </summary>
    Public ReadOnly Property TooltipEnabled As Boolean Implements IGH_Attributes.TooltipEnabled
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Obtains a tooltip for this object on the Canvas.
    ''' </summary>
    Public Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs) Implements IGH_Attributes.SetupTooltip
      ' An empty nickname falls back to the plain title. The object count is read fresh on each
      ' tooltip.
      If String.IsNullOrEmpty(_owner.NickName) Then
        e.Title = "Group"
      Else
        e.Title = String.Format("Group ({0})", _owner.NickName)
      End If
      e.Text = String.Format("Group containing {0} objects.", _owner.Objects().Count)
      e.Icon = _owner.Icon_24x24
    End Sub

    ''' <summary>
    ''' Gets or sets the bounds for these attributes.
    ''' </summary>
    Public Property Bounds As RectangleF Implements IGH_Attributes.Bounds
      Get
        ' Calling Outline() here may build and cache the layout as a side effect.
        Dim path As GraphicsPath = Outline()
        If path IsNot Nothing Then
          Return path.GetBounds()
        Else
          Return RectangleF.Empty
        End If
      End Get
      Set(value As RectangleF)
        ' Groups are laid out by their content size.
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the pivot for these attributes.
    ''' </summary>
    Public Property Pivot As PointF Implements IGH_Attributes.Pivot
      Get
        Return PointF.Empty
      End Get
      Set(value As PointF)
        ' Groups are not moved with pivot, but with selection
      End Set
    End Property

    ''' <summary>
    ''' Determines whether this group has a visible input grip.
    ''' </summary>
    Public ReadOnly Property HasInputGrip As Boolean Implements IGH_Attributes.HasInputGrip
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Determines whether this group has a visible output grip.
    ''' </summary>
    Public ReadOnly Property HasOutputGrip As Boolean Implements IGH_Attributes.HasOutputGrip
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Gets the location of the input grip for this group.
    ''' </summary>
    Public ReadOnly Property InputGrip As PointF Implements IGH_Attributes.InputGrip
      Get
        Return PointF.Empty
      End Get
    End Property

    ''' <summary>
    ''' Gets the location of the output grip for this group.
    ''' </summary>
    Public ReadOnly Property OutputGrip As PointF Implements IGH_Attributes.OutputGrip
      Get
        Return PointF.Empty
      End Get
    End Property

    ''' <summary>
    ''' Tests whether a certain point is a valid tooltip region to display a tooltip.
    ''' </summary>
    Public Function IsTooltipRegion(ByVal point As PointF) As Boolean Implements IGH_Attributes.IsTooltipRegion
      Return IsPickRegion(point)
    End Function

    ''' <summary>
    ''' Tests whether a certain point is a valid menu activation region.
    ''' </summary>
    Public Function IsMenuRegion(ByVal point As PointF) As Boolean Implements IGH_Attributes.IsMenuRegion
      Return IsPickRegion(point)
    End Function

    ''' <summary>
    ''' Tests whether a point is in a valid pick region for this object.
    ''' </summary>
    Private Function IsPickPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsPickPoint
      Return IsPickRegion(pt)
    End Function
    Private Function IsPickPoint(ByVal rec As RectangleF, ByVal method As GH_PickBox) As Boolean Implements IGH_Attributes.IsPickPoint
      Return IsPickRegion(rec, method)
    End Function
    Private Function IsTtipPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsTtipPoint
      Return IsTooltipRegion(pt)
    End Function
    ''' <summary>
    ''' Groups show no tooltip of their own.
    ''' </summary>
    Private Function TooltipSetup(ByVal tooltip As IGH_Tooltip, ByVal canvas_location As PointF) As Boolean Implements IGH_Attributes.TooltipSetup
      Return False
    End Function
    ''' <summary>
    ''' The content of a group is its whole outline.
    ''' </summary>
    Public Property ContentBox As RectangleF Implements IGH_Attributes.ContentBox
      Get
        Return Bounds
      End Get
      Set(value As RectangleF)
        Bounds = value
      End Set
    End Property
    ''' <summary>
    ''' Groups have no runtime messages, so there is no balloon.
    ''' </summary>
    Public ReadOnly Property BalloonBox As Rectangle Implements IGH_Attributes.BalloonBox
      Get
        Return Rectangle.Empty
      End Get
    End Property
    Private Sub Render(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel) Implements IGH_Attributes.Render
      RenderToCanvas(iCanvas, iChannel)
    End Sub
    ''' <summary>
    ''' The menu of a group opens anywhere a pick selects it.
    ''' </summary>
    Private Function IsMenuPoint(ByVal pt As PointF) As Boolean Implements IGH_Attributes.IsMenuPoint
      Return IsPickRegion(pt)
    End Function
    Public Function IsPickRegion(ByVal point As PointF) As Boolean Implements IGH_Attributes.IsPickRegion
      Dim path As GraphicsPath = Outline()
      If path Is Nothing Then Return False

      Return path.IsVisible(point)
    End Function

    ''' <summary>
    ''' Tests whether a certain rectangle is a valid pick region according to given methods.
    ''' </summary>
    Public Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean Implements IGH_Attributes.IsPickRegion
      Dim path As GraphicsPath = Outline()
      If path Is Nothing Then Return False

      Select Case method
        Case GH_PickBox.Window
          ' Window selection requires the whole outline bounds to lie inside the box, while
          ' crossing selection is delegated to the shared path test.
          Return box.Contains(path.GetBounds())

        Case GH_PickBox.Crossing
          Return GH_Attributes(Of GH_Group).SolvePathBoxPick(path, box, 1.0F, method)

      End Select

      Return False
    End Function

    ''' <summary>
    ''' Adds these attributes to the attribute tree.
    ''' </summary>
    Public Sub AppendToAttributeTree(ByVal attributes As List(Of IGH_Attributes)) Implements IGH_Attributes.AppendToAttributeTree
      attributes.Add(Me)
    End Sub

    ''' <summary>
    ''' Invalidates and destroys the cached layout, forcing it to be re-created the next
    ''' time it is required.
    ''' </summary>
    Public Sub ExpireLayout() Implements IGH_Attributes.ExpireLayout
      ' GraphicsPath holds a GDI+ resource, so it is disposed before its reference is dropped.
      If _outline IsNot Nothing Then _outline.Dispose()
      If _shapeCache IsNot Nothing Then _shapeCache.Clear()
      _outline = Nothing
      ' A Nothing shape cache makes IsOutlineValid return False, which guarantees a rebuild on the
      ' next render.
      _shapeCache = Nothing
      _topPoints = Nothing
      _bottomPoints = Nothing
    End Sub

    ''' <summary>
    ''' Triggers layout.
    ''' </summary>
    Public Sub PerformLayout() Implements IGH_Attributes.PerformLayout
      'Do nothing. Layout is dynamically determined by the Outline function.
    End Sub

    ''' <summary>
    ''' Draws the group shape and its name tags in the groups channel.
    ''' </summary>
    Public Sub RenderToCanvas(ByVal canvas As GH_Canvas, ByVal channel As GH_CanvasChannel) Implements IGH_Attributes.RenderToCanvas
      If channel = GH_CanvasChannel.Groups Then
        ' The layout must be expired before Outline() is called, so that moved or resized members
        ' get a fresh shape this frame rather than the cached one.
        If Not IsOutlineValid() Then ExpireLayout()
        If Outline() IsNot Nothing Then
          RenderGroupShape(canvas)
          RenderGroupTags(canvas)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Renders the shape of the group.
    ''' </summary>
    ''' <param name="canvas"></param>
    Private Sub RenderGroupShape(ByVal canvas As GH_Canvas)
      Dim bg As Color = _owner.Colour
      ' Selection keeps the owner colour's alpha but replaces its RGB, so translucent groups stay
      ' translucent when highlighted.
      If Me.Selected Then bg = Color.FromArgb(bg.A, Color.YellowGreen)
      Dim fg As Color = GH_GraphicsUtil.ScaleColour(bg, 0.25)
      ' The stroke is a darkened copy of the fill with its alpha halved by integer division, e.g.
      ' an alpha of 255 becomes 127.
      fg = Color.FromArgb(fg.A \ 2, fg)

      Dim bgBrush As New SolidBrush(bg)
      Dim fgPen As New Pen(fg, 1.0F)

      ' _outline is used directly. This relies on RenderToCanvas having just confirmed that
      ' Outline() is not Nothing.
      canvas.Graphics.FillPath(bgBrush, _outline)
      canvas.Graphics.DrawPath(fgPen, _outline)

      bgBrush.Dispose()
      fgPen.Dispose()
    End Sub

    ''' <summary>
    ''' Renders the name tag on top of the group. There is one name tag per free-form region.
    ''' </summary>
    ''' <param name="canvas"></param>
    Private Sub RenderGroupTags(ByVal canvas As GH_Canvas)

      ' Tags are dropped at zoom 0.5 and below.
      If canvas.Viewport.Zoom <= 0.5 Then Return
      If _topPoints Is Nothing Then Return
      If String.IsNullOrWhiteSpace(_owner.NickName) Then Return 'No name -->  No tag.

      Dim visibleRegion As RectangleF = RectangleF.Empty
      Select Case canvas.DrawingMode
        Case GH_CanvasMode.Thumbnail
          Return

        Case GH_CanvasMode.Control
          visibleRegion = canvas.Viewport.VisibleRegion

        ' Export inflates the region by 10000 on each side and skips the containment test below,
        ' so tags are drawn for the whole group even outside the current view.
        Case GH_CanvasMode.Export
          visibleRegion = canvas.Viewport.VisibleRegion
          visibleRegion.Inflate(10000.0F, 10000.0F)

      End Select

      ' Drawing modes not listed above leave the region empty, so no tags are drawn.
      If visibleRegion.IsEmpty Then Return 'No viewport region --> No tag.

      Dim loadingRegion As RectangleF = visibleRegion
      loadingRegion.Inflate(100.0F, 100.0F)

      For Each p As PointF In _topPoints
        ' Only the live canvas culls tags whose anchor lies outside the visible region.
        If canvas.DrawingMode = GH_CanvasMode.Control Then
          If Not visibleRegion.Contains(p) Then
            Continue For
          End If
        End If

        GH_GraphicsUtil.RenderBalloonTag(canvas.Graphics, DocObject.NickName, GH_FontServer.StandardAdjusted, p, visibleRegion)
      Next
    End Sub

    ''' <summary>
    ''' Never requests a canvas invalidation.
    ''' </summary>
    Public Function InvalidateCanvas(canvas As GH_Canvas, e As GH_CanvasMouseEvent) As Boolean Implements IGH_Attributes.InvalidateCanvas
      Return False
    End Function

    ''' <summary>
    ''' Tests if the layout shape needs to be rebuilt.
    ''' </summary>
    Private Function IsOutlineValid() As Boolean
      If _shapeCache Is Nothing Then Return False
      Dim boxes As List(Of RectangleF) = _owner.ContentBoxes()
      ' Without content boxes the layout is always reported invalid, so it is expired on every
      ' render.
      If boxes Is Nothing Then Return False
      If boxes.Count <> _shapeCache.Count Then Return False

      For i As Integer = 0 To boxes.Count - 1
        ' The comparison is order-sensitive. The same boxes returned in a different order count as
        ' a change and force a rebuild.
        If boxes(i) <> _shapeCache(i) Then Return False
      Next

      Return True
    End Function

    ''' <summary>
    ''' Gets the group outline.
    ''' </summary>
    ''' <returns></returns>
    Private Function Outline() As GraphicsPath
      ' With GH_GroupBorder.None, or when the owner has no content boxes, _outline stays Nothing.
      ' This branch then runs again on every call, Bounds is empty and no point is pickable.
      If _outline Is Nothing Then
        ' Regenerate outline
        Select Case _owner.Border
          Case GH_GroupBorder.Box
            _outline = CreateBoxOutline()
          Case GH_GroupBorder.Blob
            _outline = CreateBlobOutline()
          Case GH_GroupBorder.Rectangles
            _outline = CreateRoundBoxOutline()
          Case GH_GroupBorder.None
        End Select

        ' Cache the current shape
        _shapeCache = _owner.ContentBoxes()
        Select Case _owner.Border
          Case GH_GroupBorder.Box
            DetermineBoxTitlePoints()
          Case GH_GroupBorder.None
          Case Else
            DetermineFreeformTitlePoints()
        End Select
      End If

      Return _outline
    End Function
    Private Function CreateBoxOutline() As GraphicsPath
      Dim boxes As List(Of RectangleF) = _owner.ContentBoxes()
      If boxes Is Nothing Then Return Nothing
      If boxes.Count = 0 Then Return Nothing

      ' Get the Union of the boxes
      Dim outline As RectangleF = boxes(0)
      For i As Integer = 1 To boxes.Count - 1
        outline = RectangleF.Union(outline, boxes(i))
      Next
      ' Adds a 10-unit margin on every side, e.g. a union at (0,0) of 100x50 becomes (-10,-10) of
      ' 120x70.
      outline.Inflate(10, 10)

      Dim spath As New GraphicsPath()
      spath.AddRectangle(outline)
      Return spath
    End Function
    Private Function CreateBlobOutline() As GraphicsPath
      Dim boxes As List(Of RectangleF) = _owner.ContentBoxes()
      If boxes Is Nothing Then Return Nothing
      If boxes.Count = 0 Then Return Nothing

      Return GH_GDI_Util.Freeform_Blob(boxes, 20, 2.0)
    End Function
    Private Function CreateRoundBoxOutline() As GraphicsPath
      Dim boxes As List(Of RectangleF) = _owner.ContentBoxes()
      If boxes Is Nothing Then Return Nothing
      If boxes.Count = 0 Then Return Nothing

      ' Inflate the boxes
      Dim inflated As New List(Of Rectangle)(boxes.Count)
      For i As Integer = 0 To boxes.Count - 1
        ' Boxes are converted to integer rectangles before inflating. Each grows by 30 on every
        ' side, so 60 in width and height, before the outlines are filleted with radius 20.
        Dim bound As Rectangle = GH_Convert.ToRectangle(boxes(i))
        bound.Inflate(30, 30)
        inflated.Add(bound)
      Next

      ' If the inflated boxes give no union, no outline is produced.
      If GH_GDI_Util.BoxUnion(inflated) Is Nothing Then Return Nothing

      Return GH_GDI_Util.FilletBoxOutline(inflated, 20)
    End Function

    ''' <summary>
    ''' Computes the location(s) for title display in box layout.
    ''' </summary>
    Private Sub DetermineBoxTitlePoints()
      If _outline Is Nothing Then Return
      _topPoints = New List(Of PointF)()
      _bottomPoints = New List(Of PointF)()

      Dim bounds As RectangleF = _outline.GetBounds()
      _topPoints.Add(New PointF(bounds.X + 0.5F * bounds.Width, bounds.Y))
      _bottomPoints.Add(New PointF(bounds.X + 0.5F * bounds.Width, bounds.Bottom))
    End Sub

    ''' <summary>
    ''' Computes all title locations in free-form layout.
    ''' </summary>
    Private Sub DetermineFreeformTitlePoints()
      If _outline Is Nothing Then Return
      _topPoints = New List(Of PointF)()
      _bottomPoints = New List(Of PointF)()

      Dim points As PointF() = _outline.PathPoints
      Dim types As Byte() = _outline.PathTypes

      Dim topY As Single = Single.MaxValue
      Dim botY As Single = Single.MinValue
      Dim topP As New PointF() ' Top-most point discovered
      Dim botP As New PointF() ' Bottom-most point discovered

      For i As Integer = 0 To points.Length - 1

        ' Each Start opens a new subpath, so the previous region's extremes are flushed first. At
        ' the very first point topY is still MaxValue, so nothing is flushed and no empty region
        ' is added.
        If types(i) = CType(PathPointType.Start, Byte) Then
          ' Begin new region
          If topY < Single.MaxValue Then _topPoints.Add(topP)
          If botY > Single.MinValue Then _bottomPoints.Add(botP)
          topY = Single.MaxValue
          botY = Single.MinValue
        End If

        ' A point typed exactly Bezier is skipped when a neighbour is also Bezier, so runs of
        ' curve points never set a region's extreme; only Start, Line and isolated Bezier points
        ' do. Type bytes that carry extra flags, such as the close-subpath marker, do not equal
        ' Start or Bezier here.
        If types(i) = CType(PathPointType.Bezier, Byte) AndAlso _
          ((i > 0 AndAlso types(i - 1) = CType(PathPointType.Bezier, Byte)) OrElse _
          (i < points.Length - 1 AndAlso types(i + 1) = CType(PathPointType.Bezier, Byte))) Then
          ' Skip Bezier points that neighbour other Bezier points
        Else
          If (points(i).Y < topY) Then
            topY = points(i).Y
            topP = points(i)
          End If

          If (points(i).Y > botY) Then
            botY = points(i).Y
            botP = points(i)
          End If
        End If
      Next

      ' The loop only flushes on a Start, so the last region is added here.
      _topPoints.Add(topP)
      _bottomPoints.Add(botP)
    End Sub

    ''' <summary>
    ''' This is Nothing until Outline() has built the layout, and again after ExpireLayout. Box
    ''' layout always yields a single point centred on the top edge.
    ''' </summary>
    Friend ReadOnly Property TopPoints() As IList(Of PointF)
      Get
        Return _topPoints
      End Get
    End Property
    Friend ReadOnly Property BottomPoints() As IList(Of PointF)
      Get
        Return _bottomPoints
      End Get
    End Property

    ''' <summary>
    ''' Always ignores key interactions.
    ''' </summary>
    Public Function RespondToKeyDown(sender As GH_Canvas, e As KeyEventArgs) As GH_ObjectResponse Implements IGH_Attributes.RespondToKeyDown
      Return GH_ObjectResponse.Ignore
    End Function

    ''' <summary>
    ''' Always ignores key interactions.
    ''' </summary>
    Public Function RespondToKeyUp(sender As GH_Canvas, e As KeyEventArgs) As GH_ObjectResponse Implements IGH_Attributes.RespondToKeyUp
      Return GH_ObjectResponse.Ignore
    End Function

    ''' <summary>
    ''' Group attributes will always ignore mouse double click events.
    ''' </summary>
    Public Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseDoubleClick
      Return GH_ObjectResponse.Ignore
    End Function

    ''' <summary>
    ''' Group attributes will always ignore mouse down events.
    ''' </summary>
    Public Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseDown
      Return GH_ObjectResponse.Ignore
    End Function

    ''' <summary>
    ''' Group attributes will always ignore mouse move events.
    ''' </summary>
    Public Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseMove
      Return GH_ObjectResponse.Ignore
    End Function

    ''' <summary>
    ''' Group attributes will always ignore mouse up events.
    ''' </summary>
    Public Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_Attributes.RespondToMouseUp
      Return GH_ObjectResponse.Ignore
    End Function

    ''' <summary>
    ''' Nothing is written or read for these attributes, and both calls always report success.
    ''' </summary>
    Public Function Write(writer As GH_IWriter) As Boolean Implements IGH_Attributes.Write
      Return True
    End Function

    Public Function Read(reader As GH_IReader) As Boolean Implements IGH_Attributes.Read
      Return True
    End Function

    Public ReadOnly Property AllowMessageBalloon() As Boolean Implements IGH_Attributes.AllowMessageBalloon
      Get
        Return False
      End Get
    End Property


#End Region

  End Class

End Namespace
