' A floating parameter that takes one source and records each branch path of that source's data as
' its own item. It can also build a radial graph of the path hierarchy for its canvas attributes
' to draw. On collection it resets the graph and data, then appends one structure path per branch
' of every source that computed or collected, feeding the same paths into a tree builder. As a
' preview object it tags each item of the source data in Rhino viewports with its path and index,
' caching item positions in DataPoints until ClearData empties the cache. The graph toggle and the
' scroll ratio are saved and restored with the document.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Grasshopper.Rhinoceros.Model
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Special

  Public Class GH_ParamViewer
    Inherits GH_Param(Of GH_StructurePath)
    Implements IGH_PreviewObject

#Region "display"
    ''' <summary>
    ''' Per-branch drawing record built in DrawViewportWires: one mask colour shared by the branch,
    ''' plus the dots of those of its items that passed the viewport visibility test.
    ''' </summary>
    Public Structure BranchDisplay
      Public MaskColor As Color
      Public Dots As List(Of DotDisplay)
      Public ReadOnly Property TextColor As Color
        Get
          ' Text contrasts with the mask: a mask with HSL brightness below 0.3 (black is 0) gets
          ' white text, while a mid gray of 128 (about 0.5) gets black.
          If MaskColor.GetBrightness() < 0.3F Then
            Return Color.White
          Else
            Return Color.Black
          End If
        End Get
      End Property
    End Structure

    ''' <summary>
    ''' One item's tag; once a source has more than 1000 visible dots, only Center is filled and
    ''' Label and TextHeigh keep their defaults.
    ''' </summary>
    Public Structure DotDisplay
      Public Center As Point3d
      Public Label As String
      Public TextHeigh As Double
    End Structure

#End Region

#Region "graph"
    ''' <summary>
    ''' These equal 90, 135 and 10 degrees and are passed in this order as the three angles of
    ''' SolveLeafAngles.
    ''' </summary>
    Private Shared ReadOnly tree_angle As Single = CSng(Math.PI) * 0.5F
    Private Shared ReadOnly tree_spread As Single = CSng(Math.PI) * 0.75F
    Private Shared ReadOnly leaf_angle As Single = CSng(Math.PI / 18.0)
    ''' <summary>
    ''' Stays Nothing whenever the graph is off or no paths were collected, so readers must check
    ''' for Nothing; it is rebuilt on every collection.
    ''' </summary>
    Private m_graphic_tree As GH_GraphicBranch
    Private m_graphic_args As GH_GraphicTreeDisplayArgs

    Public ReadOnly Property GraphicTree As GH_GraphicBranch
      Get
        Return m_graphic_tree
      End Get
    End Property

    Public ReadOnly Property GraphicTreeArgs As GH_GraphicTreeDisplayArgs
      Get
        Return m_graphic_args
      End Get
    End Property

    ''' <summary>
    ''' Setting this does not rebuild the graph by itself; Menu_ToggleDisplayClicked re-collects
    ''' right after flipping it.
    ''' </summary>
    Private m_display_graph As Boolean = False

    Public Property DisplayGraph As Boolean
      Get
        Return m_display_graph
      End Get
      Set(ByVal value As Boolean)
        m_display_graph = value
      End Set
    End Property

#End Region

#Region "scroll"
    Private m_scroll As Double = 0.0#

    Public Property ScrollRatio As Double
      Get
        Return m_scroll
      End Get
      Set(ByVal value As Double)
        ' Clamped into 0 to 1, so 1.7 becomes 1.0 and -0.2 becomes 0.0.
        m_scroll = value
        m_scroll = Math.Min(m_scroll, 1.0#)
        m_scroll = Math.Max(m_scroll, 0.0#)
      End Set
    End Property

#End Region

    ''' <summary>
    ''' Hidden starts True, so viewport tags stay off until preview is enabled; tree access makes
    ''' the whole structure arrive rather than single items or lists.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Param Viewer", "Viewer", "A viewer for data structures.", "Params", "Util"))
      Me.Hidden = True
      Me.Optional = True
      Me.Access = GH_ParamAccess.tree
    End Sub

    Public Overrides Sub CreateAttributes()
      MyBase.m_attributes = New GH_ParamViewerAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{72A29B54-2E48-474b-A400-D2124C4EDF79}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ParamViewer_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides Sub AddSource(source As IGH_Param)
      AddSource(source, 0)
    End Sub

    ''' <summary>
    ''' The index is ignored and every earlier wire is removed, so at most one source stays and the
    ''' newest wins; re-adding the sole existing source returns early without rewiring.
    ''' </summary>
    Public Overrides Sub AddSource(source As IGH_Param, index As Integer)
      If Sources.Count = 1 AndAlso Sources(0) Is source Then
        Exit Sub
      End If

      RemoveAllSources()
      MyBase.AddSource(source, 0)

      ' The layout is adjusted only while a wire-drag interaction is active on the active canvas,
      ' that is, for connections made by dragging a wire.
      If Attributes IsNot Nothing AndAlso Instances.ActiveCanvas IsNot Nothing Then
        Dim ia As IGH_MouseInteraction = Instances.ActiveCanvas.ActiveInteraction
        If ia IsNot Nothing AndAlso TypeOf ia Is GH_WireInteraction Then
          CType(Attributes, GH_ParamViewerAttributes).AdjustLayout()
        End If
      End If
    End Sub

    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Graph and data are both cleared first, so empty or failed input leaves nothing from an
      ' earlier solution.
      m_graphic_tree = Nothing
      MyBase.VolatileData.Clear()
      Dim tree_builder As New GH_TreeBuilder()

      For Each source In Sources
        source.CollectData()

        ' Only computed or collected sources contribute; failed sources, and any other phase, fall
        ' through and add nothing.
        Select Case source.Phase
          Case GH_SolutionPhase.Computed, GH_SolutionPhase.Collected
            'Merge all data
            If source.VolatileData.PathCount = 0 Then Continue For
            ' One structure path is appended per branch, not per item, so a source with 5 branches
            ' yields 5 items here however many values each branch holds.
            For i As Integer = 0 To source.VolatileData.PathCount - 1
              Dim q_path As GH_Path = source.VolatileData.Path(i)
              m_data.Append(New GH_StructurePath(q_path))
              ' The same path also goes to the tree builder, whose AllPaths becomes the input for
              ' the graph below.
              tree_builder.AddPathRecursive(q_path)
            Next
          Case GH_SolutionPhase.Failed
            ' Ignore failures.
        End Select
      Next

      ' With the graph off or no paths the graph stays Nothing, and the layout is still expired.
      Dim paths As List(Of GH_Path) = If(DisplayGraph, tree_builder.AllPaths, Nothing)
      If paths IsNot Nothing AndAlso paths.Count > 0 Then
        m_graphic_tree = New GH_GraphicBranch
        m_graphic_tree.GrowTree(paths)
        m_graphic_args = New GH_GraphicTreeDisplayArgs

        m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, m_graphic_args)
        ' The distribution step is the reciprocal of the longest path length that SolveLeafAngles
        ' stores in the args; a longest length of 4 gives 0.25.
        m_graphic_tree.Distribute_Phylogenetic(1.0# / m_graphic_args.maxPathLength)
      End If

      ' Layout is expired on every collection, graph or not, so the attributes resize to the new
      ' path list.
      Attributes.ExpireLayout()
    End Sub

    ''' <summary>
    ''' The viewer keeps no data of its own, so this path only clears the graph and the data.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_graphic_tree = Nothing
      MyBase.VolatileData.Clear()
    End Sub

    ''' <summary>
    ''' Builds the help page around a five-branch example: a drawn tree in a code block, then the
    ''' listing the viewer shows for it.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = [Name]
      }
      ' This text is passed through GH_HtmlFormatter.ReplaceBoxDrawingCodes before it is embedded
      ' in the page.
      Dim tree As String = "~~~~~~~~~~5 <BR>" & Environment.NewLine &
"~~4~~~~~~~● <BR>" & Environment.NewLine &
"~~●~~~3~~~●~~~~~~~3 <BR>" & Environment.NewLine &
"~~●~~~●~~~●~~~2~~~● <BR>" & Environment.NewLine &
"~~●~~~●~~~●~~~●~~~● <BR>" & Environment.NewLine &
"~~●~~~●~~~●~~~●~~~● <BR>" & Environment.NewLine &
"~~║~~~║~~~║~~~║~~~║ <BR>" & Environment.NewLine &
"~~║~{0;1}~║~{0;3}~║ <BR>" & Environment.NewLine &
"~~║~~~║~~~║~~~║~~~║ <BR>" & Environment.NewLine &
"{0;0}~║~{0;2}~║~{0;4} <BR>" & Environment.NewLine &
"~~╚═══╩═══╬═══╩═══╝ <BR>" & Environment.NewLine &
"~~~~~~~~~~║ <BR>" & Environment.NewLine &
"~~~~~~~~~{0} <BR>" & Environment.NewLine &
"~~~~~~~~~~║ <BR>" & Environment.NewLine &
"~~~----───╨────----" & Environment.NewLine

      html.Description = "As of Grasshopper 0.6, data can be stored in hierarchical structures not dissimilar to a branching tree. " &
"Data is still stored in lists, but each list now has a 'path', which is a series of indices that describe the position of the data branch " &
"inside the tree. <BR><BR>" & Environment.NewLine &
"For example, if we divide 5 curves by length, each curve might give us a different amount of division points. " &
"All 4 points that originate from the first curve will be stored in a branch at path {0;0} " &
"and all 5 points that originate from the third curve will be stored at path {0;2} : <BR><BR>" & Environment.NewLine &
"<code>" & GH_HtmlFormatter.ReplaceBoxDrawingCodes(tree) & "</code> <BR><BR>" & Environment.NewLine &
"Note that Branch {0} contains no data and is thus omitted from the data structure. <BR>" & Environment.NewLine &
"The representation of this data tree in the param viewer will be: <BR>" & Environment.NewLine &
"<code>" & Environment.NewLine &
"Structure (Paths = 5) <BR>" & Environment.NewLine &
"path {0;0} (N = 4) <BR>" & Environment.NewLine &
"path {0;1} (N = 3) <BR>" & Environment.NewLine &
"path {0;2} (N = 5) <BR>" & Environment.NewLine &
"path {0;3} (N = 2) <BR>" & Environment.NewLine &
"path {0;4} (N = 3) <BR> </code>"

      html.ContactURI = "https://discourse.teltera.com/"
      ' Restates the single-source rule that AddSource enforces.
      html.AddRemark("Param viewers can only be connected to a single input. If you try and add more inputs, only the newest one will be kept.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      ' The item's checked state mirrors DisplayGraph, and its font is made bold.
      With GH_DocumentObject.Menu_AppendItem(menu, "Draw Tree", AddressOf Menu_ToggleDisplayClicked, My.Resources.Res_ContextMenu.ParamViewer_DrawTree_16X16, True, DisplayGraph)
        .Font = GH_FontServer.NewFont(.Font, FontStyle.Bold)
      End With
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
    End Sub

    Public Sub Menu_ToggleDisplayClicked(sender As Object, e As EventArgs)
      ' Re-collecting at once builds or discards the graph without waiting for a new solution; the
      ' canvas is then redrawn to show it.
      DisplayGraph = Not DisplayGraph
      CollectVolatileData_FromSources()
      Instances.RedrawCanvas()
    End Sub

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetBoolean("DisplayGraph", DisplayGraph)
      writer.SetDouble("ScrollRatio", ScrollRatio)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Defaults are set first because TryGet leaves the target untouched when a key is missing;
      ' the fields are passed directly, so a stored scroll value skips the setter's clamp.
      DisplayGraph = False
      ScrollRatio = 0.0#
      reader.TryGetBoolean("DisplayGraph", m_display_graph)
      reader.TryGetDouble("ScrollRatio", m_scroll)
      Return MyBase.Read(reader)
    End Function

#Region "cleanup"
    Public Overrides Sub ClearData()
      ' The position cache is emptied along with the data, so the next draw recomputes centres
      ' from the new items.
      Me.DataPoints.Clear()
      MyBase.ClearData()
    End Sub

#End Region

#Region "preview"

    ''' <summary>
    ''' Picks an anchor point for one item by its type; bbox.Center is the fallback and a Nothing
    ''' item gives Point3d.Unset.
    ''' </summary>
    Private Shared Function GetItemCenter(ByVal item As Object, ByVal bbox As BoundingBox) As Point3d
      If item Is Nothing Then Return Point3d.Unset

      Dim center = bbox.Center

      If TypeOf item Is ModelObject Then
        ' Model objects recurse on their geometry with the same box.
        center = GetItemCenter(CType(item, ModelObject).Geometry, bbox)
      ElseIf TypeOf item Is GH_Point Then
        center = CType(item, GH_Point).Value
      ElseIf TypeOf item Is GH_Plane Then
        Dim value = CType(item, GH_Plane).Value
        center = value.Origin
      ElseIf TypeOf item Is GH_Line Then
        Dim value = CType(item, GH_Line).Value
        center = value.PointAt(0.5)
      ElseIf TypeOf item Is GH_Rectangle Then
        Dim value = CType(item, GH_Rectangle).Value
        ' Rectangles and circles use the outline point at parameter 0, not their middle.
        center = value.PointAt(0)
      ElseIf TypeOf item Is GH_Circle Then
        Dim value = CType(item, GH_Circle).Value
        center = value.PointAt(0)
      ElseIf TypeOf item Is GH_Arc Then
        Dim arc = CType(item, GH_Arc)
        center = arc.Value.MidPoint
      ElseIf TypeOf item Is GH_Curve Then
        Dim fcrv = CType(item, GH_Curve).Value
        ' Open curves use the domain midpoint (domain 0 to 10 gives t = 5); closed curves use the
        ' domain start.
        center = If(fcrv Is Nothing, Point3d.Unset,
                  fcrv.PointAt(If(fcrv.IsClosed, fcrv.Domain.T0, fcrv.Domain.Mid)))
      ElseIf TypeOf item Is GH_Surface Then
        Dim form = CType(item, GH_Surface).Value
        Dim face = If(form Is Nothing OrElse form.Faces.Count = 0, Nothing, form.Faces(0))
        ' Only the first face is used, and each direction follows the curve rule: start if closed,
        ' midpoint otherwise.
        center = If(face Is Nothing, Point3d.Unset,
                  face.PointAt(If(face.IsClosed(0), face.Domain(0).T0, face.Domain(0).Mid),
                               If(face.IsClosed(1), face.Domain(1).T0, face.Domain(1).Mid)))
      ElseIf TypeOf item Is GH_Hatch Then
        Dim h = CType(item, GH_Hatch).Value
        ' The bounding-box centre is projected onto the hatch plane.
        center = If(h Is Nothing, Point3d.Unset, h.Plane.ClosestPoint(center))
      ElseIf TypeOf item Is GH_TextDot Then
        Dim dot = CType(item, GH_TextDot).Value
        center = If(dot Is Nothing, Point3d.Unset, dot.Point)
      ElseIf TypeOf item Is GH_Centermark Then
        Dim mark = CType(item, GH_Centermark).Value
        center = If(mark Is Nothing, Point3d.Unset, mark.Plane.Origin)
      ElseIf TypeOf item Is GH_Dimension Then
        Dim dimension = CType(item, GH_Dimension).Value
        ' The text position is read as coordinates in the dimension's plane.
        center = If(dimension Is Nothing, Point3d.Unset, dimension.Plane.PointAt(dimension.TextPosition.X, dimension.TextPosition.Y))
      ElseIf TypeOf item Is GH_AnnotationBase Then
        Dim aob As AnnotationBase = CType(item, GH_AnnotationBase).Value
        center = If(aob Is Nothing, Point3d.Unset, aob.Plane.Origin)
      Else
        ' Other types anchor at the centre of the box's top face: a box from z 0 to 4 has centre z
        ' 2, raised by 2 to 4.
        center += (Vector3d.ZAxis * bbox.Diagonal.Z * 0.5)
      End If

      Return center
    End Function

    ''' <summary>
    ''' Tags every item of each visible preview-capable source, or draws only an outline box for
    ''' very large trees.
    ''' </summary>
    Private Sub IGH_PreviewObject_DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      If Locked OrElse Hidden Then Exit Sub

      Try
        ' An identity model transform is pushed so points draw in world coordinates; the Finally
        ' pops it even if drawing throws.
        args.Display.PushModelTransform(Transform.Identity)

        Dim dpi_scale = args.Display.DpiScale
        Dim vp = args.Viewport
        Dim cam_x = vp.CameraX
        Dim cam_y = vp.CameraY
        ' Plan-like views, whose camera direction is within 0.1 degrees of world Z, lift the dots
        ' by a negligible amount instead of 1.5 dot sizes.
        Dim parallel As Boolean = vp.CameraZ.IsParallelTo(Vector3d.ZAxis, RhinoMath.ToRadians(0.1))

        ' Polylines use this colour; dot masks use it only while selected, otherwise each branch
        ' gets its own gray.
        Dim mask_color As Color = If(Attributes.Selected, args.WireColour_Selected, ApplicationSettings.AppearanceSettings.LockedObjectColor)
        Dim dot_size = 8.0

        For i As Integer = 0 To SourceCount - 1
          Dim p As IGH_PreviewObject = TryCast(Sources(i), IGH_PreviewObject)
          If p Is Nothing OrElse Not vp.IsVisible(p.ClippingBox) Then Continue For
          Dim tree = Sources(i).VolatileData

          ' Above 100000 items no item is drawn, only a dashed, inflated box with corner marks.
          If tree.DataCount > 100000 Then
            Dim s = 1.0
            Dim bbox = p.ClippingBox
            ' s is pixels per world unit at the box centre, corrected for DPI, so 10 / s is about
            ' 10 logical pixels; with s = 20 the box grows by 0.5 units.
            vp.GetWorldToScreenScale(bbox.Center, s)
            s /= dpi_scale

            bbox.Inflate(10.0 / s)

            ' GetEdges may return Nothing, and an empty array then skips the loop.
            Dim edges = If(bbox.GetEdges(), Array.Empty(Of Line))
            For ii As Integer = 0 To edges.Length - 1
              Dim edge = edges(ii)
              args.Display.DrawPatternedLine(edge.From, edge.To, mask_color, 240, 1)
            Next

            args.Display.DrawBoxCorners(bbox, mask_color, 10.0 / s, args.DefaultCurveThickness * 2)
            Continue For
          End If

          Dim ni = tree.PathCount
          Dim branches As New List(Of BranchDisplay) : branches.Capacity = ni

          Dim count As Integer = 0
          Dim branch_interval As New Interval(0, ni - 1)

          For ii As Integer = 0 To ni - 1
            Dim q_path = tree.Path(ii)
            Dim q_list = tree.Branch(ii)

            Dim bd As New BranchDisplay With {.MaskColor = mask_color, .Dots = New List(Of DotDisplay)(q_list.Count)}
            If Not Attributes.Selected Then
              ' Branch grays run from black to white by position: with 5 branches ii = 0 to 4
              ' gives 0, 64, 128, 191 and 255.
              Dim z As Integer = CInt(branch_interval.NormalizedParameterAt(ii) * 255.0)
              bd.MaskColor = Color.FromArgb(z, z, z)
            End If


            Dim found_branch As Nullable(Of Point3d)() = Nothing
            ' The cache is keyed by source index and path, so two sources sharing a path keep
            ' separate entries.
            Dim branch_found As Boolean = DataPoints.TryGetValue(New ValueTuple(Of Integer, GH_Path)(i, q_path), found_branch)

            If Not branch_found Then

              ' no hit on cache so figure a center
              found_branch = New Nullable(Of Point3d)(q_list.Count - 1) {}
              ' A fresh array of empty slots is stored before filling; items without preview data
              ' or with an invalid centre keep an empty slot and are skipped on later draws.
              DataPoints(New ValueTuple(Of Integer, GH_Path)(i, q_path)) = found_branch

            End If

            Dim branch_points As New List(Of Point3d)(q_list.Count)
            For iii As Integer = 0 To q_list.Count - 1
              Dim pt As Point3d

              If Not branch_found Then

                ' no hit on cache so derive center from data
                Dim preview = TryCast(q_list(iii), IGH_PreviewData)
                If preview Is Nothing Then Continue For

                Dim bbox = preview.ClippingBox
                pt = GetItemCenter(preview, bbox)
                If Not pt.IsValid Then Continue For
                found_branch(iii) = pt

              ElseIf found_branch(iii).HasValue Then

                ' hit on cache so use the stored center
                pt = found_branch(iii).Value
              Else
                Continue For
              End If

              Dim scale = 1.0
              ' The dot size is 8 logical pixels expressed in world units; a scale of 4 after DPI
              ' gives a size of 2 and, in perspective, a lift of 3.
              vp.GetWorldToScreenScale(pt, scale)

              scale /= dpi_scale
              Dim size = dot_size / scale
              pt.Z += (size * If(parallel, Double.Epsilon, 1.5))

              ' Points outside the view get no dot but still join the branch polyline below.
              If vp.IsVisible(pt) Then
                ' count runs across the whole source, so the first 1001 visible items (count 0 to
                ' 1000) get labels and later ones only a position.
                If count <= 1000 Then
                  bd.Dots.Add(New DotDisplay With {
                            .Center = pt,
                            .Label = String.Format("{0}({1})", q_path, iii),
                            .TextHeigh = size
                        })
                Else
                  bd.Dots.Add(New DotDisplay With {.Center = pt})
                End If
                count += 1
              End If

              branch_points.Add(pt)
            Next

            If bd.Dots.Count > 0 Then branches.Add(bd)
            If branch_points.Count > 1 Then args.Display.DrawDottedPolyline(branch_points, mask_color, False)
          Next

          If count > 0 Then
            ' With at most 1000 dots, labels are drawn as masked text; otherwise every branch
            ' falls through to plain points, labelled dots included.
            If count <= 1000 Then
              Using t As New TextEntity With {
                          .TextHorizontalAlignment = TextHorizontalAlignment.Center,
                          .TextVerticalAlignment = TextVerticalAlignment.Middle,
                          .TextOrientation = TextOrientation.InView,
                          .MaskEnabled = True,
                          .MaskFrame = DimensionStyle.MaskFrame.CapsuleFrame,
                          .MaskColorSource = DimensionStyle.MaskType.MaskColor,
                          .MaskColor = mask_color
                      }
                For Each bd In branches
                  t.MaskColor = bd.MaskColor
                  Dim c = bd.TextColor
                  For Each cc In bd.Dots
                    ' The text plane uses the camera axes, so labels face the view.
                    t.Plane = New Plane(cc.Center, cam_x, cam_y)
                    t.TextHeight = cc.TextHeigh
                    t.RichText = AnnotationBase.PlainTextToRtf(cc.Label)
                    args.Display.DrawAnnotation(t, c)
                  Next
                Next
              End Using
              Continue For
            End If

            For Each bd In branches
              ' Each dot centre is drawn as an 8-pixel round point in its branch's text and mask
              ' colours.
              args.Display.DrawPoints(bd.Dots.Select(Function(x) x.Center), PointStyle.RoundSimple, bd.TextColor, bd.MaskColor, 8.0F, 1.0F, 0.0F, 0.0F, True, True)
            Next
          End If
        Next
      Finally
        args.Display.PopModelTransform()
      End Try
    End Sub

    ''' <summary>
    ''' Caches the location of the each point. The Nullable array contains the location.
    ''' If the data changes then the location will be null. Null values will be stored
    ''' until the data goes away.
    ''' </summary>
    Friend ReadOnly Property DataPoints As New SortedList(Of (Integer, GH_Path), Point3d?())

    ''' <summary>
    ''' Nothing is drawn in the shaded pass; all output happens in the wires pass.
    ''' </summary>
    Private Sub IGH_PreviewObject_DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Friend Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    ''' <summary>
    ''' True as soon as any source is itself a preview object.
    ''' </summary>
    Friend ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        For i As Integer = 0 To SourceCount - 1
          Dim o = TryCast(Sources(i), IGH_PreviewObject)
          If o Is Nothing Then Continue For
          Return True
        Next
        Return False
      End Get
    End Property

    Private ReadOnly Property IGH_PreviewObject_ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Stays empty while the viewer is locked or hidden, so nothing is reserved for it in the
        ' viewport.
        Dim bb As BoundingBox = BoundingBox.Empty
        If Locked OrElse Hidden Then Return bb

        For i As Integer = 0 To SourceCount - 1
          Dim p As IGH_PreviewObject = TryCast(Sources(i), IGH_PreviewObject)
          If p IsNot Nothing Then bb.Union(p.ClippingBox)
        Next

        ' Flat boxes grow in Z by 5% of the diagonal length (a flat 30 by 40 box has diagonal 50,
        ' giving 2.5), others by 5% of their height; this gives room in Z for the tags, which are
        ' drawn lifted above the items.
        Dim z As Double = If(bb.Diagonal.Z < RhinoMath.ZeroTolerance, bb.Diagonal.Length, bb.Diagonal.Z)
        bb.Inflate(0.0, 0.0, z * 0.05)

        Return bb
      End Get
    End Property

#End Region

  End Class

End Namespace
