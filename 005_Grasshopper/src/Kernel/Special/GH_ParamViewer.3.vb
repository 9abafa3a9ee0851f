' Shows the branch structure of one upstream parameter and draws viewport labels for its items.
' AddSource keeps a single source. CollectVolatileData_FromSources turns each source path into one
' GH_StructurePath item and, when DisplayGraph is on, grows and solves a GH_GraphicBranch layout
' from those paths. DrawViewportWires labels each previewable item with its path and index at a
' representative point and links the labels of each branch with a dotted polyline. Label points
' are cached in DataPoints between redraws and dropped by ClearData. DisplayGraph and ScrollRatio
' are saved by Write and restored by Read.
Imports System.Collections.Generic
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A special class for viewing parameter contents.
  ''' </summary>
  Public Class GH_ParamViewer
    Inherits GH_Param(Of GH_StructurePath)
    Implements IGH_PreviewObject

#Region "fields"

    ''' <summary>
    ''' If True, then this Param Viewer has been asked to display a branch layout.
    ''' </summary>
    Private m_display_graph As Boolean = False

    ''' <summary>
    ''' The graphic tree which forms the branching layout.
    ''' </summary>
    Private m_graphic_tree As GH_GraphicBranch

    ''' <summary>
    ''' Display parameters specific to the layout.
    ''' </summary>
    Private m_graphic_args As GH_GraphicTreeDisplayArgs

    ''' <summary>
    ''' When there is not enough room to render data at the specified zoom level, 
    ''' the scroll ratio specifies a fractional offset for the data. In this way the 
    ''' complete contents of the data can be read by scrolling.
    ''' </summary>
    Private m_scroll As Double = 0.0

    ''' <summary>
    ''' Label anchor cache keyed by (source index, branch path), with one nullable slot per item in
    ''' that branch. A slot stays Nothing when the item is not previewable or gave an invalid point,
    ''' so later redraws skip that item too. DrawViewportWires fills an entry the first time its key
    ''' is drawn, and only ClearData empties the cache.
    ''' </summary>
    Public DataPoints As New SortedList(Of (Integer, GH_Path), Point3d?())()

#End Region

#Region "constants"

    ''' <summary>
    ''' Angles in radians for SolveLeafAngles: a 90 degree tree direction, a 135 degree spread and a
    ''' 10 degree leaf angle.
    ''' </summary>
    Private Shared tree_angle As Single = CType(Math.PI / 2.0, Single)
    Private Shared tree_spread As Single = CType(3.0 * Math.PI / 4.0, Single)
    Private Shared leaf_angle As Single = CType(Math.PI / 18.0, Single)

#End Region

#Region "hidden properties"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{72A29B54-2E48-474b-A400-D2124C4EDF79}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
      Get
        Return Grasshopper.Kernel.GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Param viewers are created as hidden objects.
    ''' </summary>
    Friend Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    ''' <summary>
    ''' Retrieve the display icon for this param.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ParamViewer_24x24
      End Get
    End Property

    ''' <summary>
    ''' Floating means the param stands alone on the canvas rather than as a component input or
    ''' output.
    ''' </summary>
    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Property DisplayGraph As Boolean
      Get
        Return Me.m_display_graph
      End Get
      Set(ByVal value As Boolean)
        Me.m_display_graph = value
      End Set
    End Property

    ''' <summary>
    ''' Access to the graphic tree which forms a branching layout.
    ''' </summary>
    Public ReadOnly Property GraphicTree() As GH_GraphicBranch
      Get
        Return Me.m_graphic_tree
      End Get
    End Property

    ''' <summary>
    ''' Access to the graphic settings which specifies how a branching
    ''' layout should look.
    ''' </summary>
    Public ReadOnly Property GraphicTreeArgs() As GH_GraphicTreeDisplayArgs
      Get
        Return Me.m_graphic_args
      End Get
    End Property

    ''' <summary>
    ''' Stored values are clamped to 0..1, so setting 1.7 stores 1.0 and setting -0.2 stores 0.0.
    ''' </summary>
    Public Property ScrollRatio() As Double
      Get
        Return Me.m_scroll
      End Get
      Set(ByVal value As Double)
        Me.m_scroll = value
        Me.m_scroll = Math.Min(Me.m_scroll, 1.0)
        Me.m_scroll = Math.Max(Me.m_scroll, 0.0)
      End Set
    End Property

#End Region

#Region "construction"

    ''' <summary>
    ''' Initializes a new instance of a Param Viewer
    ''' </summary>
    Public Sub New()
      ' The viewer starts hidden, so it draws no preview until it is shown. Tree access means it
      ' receives the whole source tree at once rather than item by item.
      MyBase.New(New GH_InstanceDescription("Param Viewer", "Viewer", "A viewer for data structures.", "Params", "Util"))
      Me.Hidden = True
      Me.Optional = True
      Me.Access = GH_ParamAccess.tree
    End Sub

    Public Overrides Sub CreateAttributes()
      Me.m_attributes = New GH_ParamViewerAttributes(Me)
    End Sub

    ''' <summary>
    ''' The single-argument overload passes index 0 to the indexed overload, so both paths keep the
    ''' one-source rule.
    ''' </summary>
    Public Overrides Sub AddSource(source As IGH_Param)
      AddSource(source, 0)
    End Sub

    ''' <summary>
    ''' A param viewer can only absorb data from one uptream source at a time.
    ''' </summary>
    Public Overrides Sub AddSource(ByVal source As IGH_Param, ByVal index As Integer)
      ' Reconnecting the current sole source does nothing. Any other connection first removes
      ' every existing source, so at most one remains, and the requested index is ignored. The
      ' layout is only adjusted while the user is dragging a wire on the active canvas.
      If Me.Sources.Count = 1 AndAlso Me.Sources(0) Is source Then Return
      Me.RemoveAllSources()
      MyBase.AddSource(source, 0)
      If Me.Attributes IsNot Nothing AndAlso Instances.ActiveCanvas IsNot Nothing Then
        Dim ma As IGH_MouseInteraction = Instances.ActiveCanvas.ActiveInteraction
        If ma IsNot Nothing AndAlso TypeOf ma Is GH_WireInteraction Then
          DirectCast(Me.Attributes, GH_ParamViewerAttributes).AdjustLayout()
        End If
      End If
    End Sub

#End Region

#Region "(de)serialization"

    ''' <summary>
    ''' The two viewer settings are written before the base param data.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("DisplayGraph", Me.DisplayGraph)
      writer.SetDouble("ScrollRatio", Me.ScrollRatio)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are reset first because TryGet leaves the field unchanged when a key is missing,
      ' so a file without these keys loads with the graph off and scroll at 0. The fields are then
      ' assigned directly, which bypasses the ScrollRatio clamp.
      Me.DisplayGraph = False
      Me.ScrollRatio = 0.0
      reader.TryGetBoolean("DisplayGraph", Me.m_display_graph)
      reader.TryGetDouble("ScrollRatio", Me.m_scroll)
      Return MyBase.Read(reader)
    End Function

#End Region

#Region "IO"

    ''' <summary>
    ''' Each source collects its own data first. Sources not in the Collected or Computed phase are
    ''' skipped, and so are sources with no paths. Every path becomes one GH_StructurePath item and
    ''' is also added to the tree builder. That builder supplies the path list for the optional
    ''' graphic layout.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()

      'Clear the active graphic tree
      Me.m_graphic_tree = Nothing
      Me.VolatileData.Clear()

      ' The builder gathers paths from all sources, while m_data receives one item per path in
      ' source order.
      Dim [structure] As New GH_TreeBuilder()

      'Capture everything
      For Each source As IGH_Param In Me.Sources
        source.CollectData()
        Select Case source.Phase
          Case GH_SolutionPhase.Collected, GH_SolutionPhase.Computed
            'Ok, do nothing like it's not there.
          Case Else
            Continue For
        End Select

        If source.VolatileData.PathCount = 0 Then Continue For

        For i As Integer = 0 To source.VolatileData.PathCount - 1
          Dim path As GH_Path = source.VolatileData.Paths(i)

          'Add this data to our data holder.
          Me.m_data.Append(New GH_StructurePath(path))

          'Add it to the tree-building workspace as well.
          [structure].AddPathRecursive(path)
        Next
      Next

      'Now let's see if we're asked to display our tree.
      If Me.DisplayGraph Then
        Dim src_paths As List(Of GH_Path) = [structure].AllPaths
        ' Returning early here, when there are no paths, also skips the layout expiry at the end
        ' of the method.
        If (src_paths Is Nothing) Then Exit Sub
        If (src_paths.Count = 0) Then Exit Sub

        'Build the graphic tree into which all our data is loaded.
        Me.m_graphic_tree = New GH_GraphicBranch()
        Me.m_graphic_tree.GrowTree(src_paths)

        'Now set up the graphic tree settings.
        Me.m_graphic_args = New GH_GraphicTreeDisplayArgs()
        ' SolveLeafAngles fills the new display args, including maxPathLength.
        ' Distribute_Phylogenetic uses that value in the next step, so this call must come first.
        Me.m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, Me.m_graphic_args)

        'And finally, solve the tree delta distances.
        Me.m_graphic_tree.Distribute_Phylogenetic(1.0 / Me.m_graphic_args.maxPathLength)
      End If
      ' Expiring the layout makes the attributes re-measure for the new path list or tree.
      Me.Attributes.ExpireLayout()
    End Sub

    ''' <summary>
    ''' The viewer has no stored data of its own, so the custom collection path only clears the tree
    ''' and the data.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      Me.m_graphic_tree = Nothing
      Me.VolatileData.Clear()
    End Sub

#End Region

#Region "documentation"

    ''' <summary>
    ''' Create an HTML formatted string containing the Help information for this instance.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = Me.Name

      ' Box-drawing markup for the example tree in the help page. ReplaceBoxDrawingCodes converts
      ' it before it is wrapped in a code block.
      Dim tableMarkup As String = "~~~~~~~~~~5 <BR>" + Environment.NewLine + _
              "~~4~~~~~~~● <BR>" + Environment.NewLine + _
              "~~●~~~3~~~●~~~~~~~3 <BR>" + Environment.NewLine + _
              "~~●~~~●~~~●~~~2~~~● <BR>" + Environment.NewLine + _
              "~~●~~~●~~~●~~~●~~~● <BR>" + Environment.NewLine + _
              "~~●~~~●~~~●~~~●~~~● <BR>" + Environment.NewLine + _
              "~~║~~~║~~~║~~~║~~~║ <BR>" + Environment.NewLine + _
              "~~║~{0;1}~║~{0;3}~║ <BR>" + Environment.NewLine + _
              "~~║~~~║~~~║~~~║~~~║ <BR>" + Environment.NewLine + _
              "{0;0}~║~{0;2}~║~{0;4} <BR>" + Environment.NewLine + _
              "~~╚═══╩═══╬═══╩═══╝ <BR>" + Environment.NewLine + _
              "~~~~~~~~~~║ <BR>" + Environment.NewLine + _
              "~~~~~~~~~{0} <BR>" + Environment.NewLine + _
              "~~~~~~~~~~║ <BR>" + Environment.NewLine + _
              "~~~----───╨────----" + Environment.NewLine
      html.Description = "As of Grasshopper 0.6, data can be stored in hierarchical structures " & _
                         "not dissimilar to a branching tree. Data is still stored in lists, " & _
                         "but each list now has a 'path', which is a series of indices that " & _
                         "describe the position of the data branch inside the tree. <BR><BR>" + Environment.NewLine + _
                         "For example, if we divide 5 curves by length, each curve might give us " & _
                         "a different amount of division points. All 4 points that originate from " & _
                         "the first curve will be stored in a branch at path {0;0} and all 5 points " & _
                         "that originate from the third curve will be stored at path {0;2} : <BR><BR>" + Environment.NewLine + _
                         "<code>" + GH_HtmlFormatter.ReplaceBoxDrawingCodes(tableMarkup) + "</code> <BR><BR>" + Environment.NewLine + _
                         "Note that Branch {0} contains no data and is thus omitted from the data structure. <BR>" + Environment.NewLine + _
                         "The representation of this data tree in the param viewer will be: <BR>" + Environment.NewLine + _
                         "<code>" + Environment.NewLine + _
                         "Structure (Paths = 5) <BR>" + Environment.NewLine + _
                         "path {0;0} (N = 4) <BR>" + Environment.NewLine + _
                         "path {0;1} (N = 3) <BR>" + Environment.NewLine + _
                         "path {0;2} (N = 5) <BR>" + Environment.NewLine + _
                         "path {0;3} (N = 2) <BR>" + Environment.NewLine + _
                         "path {0;4} (N = 3) <BR> </code>"
      html.ContactURI = "https://forum.example/"
      ' This remark describes the AddSource behaviour, where connecting a new source replaces the
      ' old one.
      html.AddRemark("Param viewers can only be connected to a single input. If you try and add more inputs, only the newest one will be kept.",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property

#End Region

#Region "menu"

    ''' <summary>
    ''' Override the standard context menu function by adding some more context-sensitive options.
    ''' </summary>
    ''' <param name="menu"></param>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' The Draw Tree item is shown checked when DisplayGraph is on and is set in bold.
      Dim item As System.Windows.Forms.ToolStripMenuItem = Menu_AppendItem(menu, "Draw Tree", New EventHandler(AddressOf Me.Menu_ToggleDisplayClicked), My.Resources.Res_ContextMenu.ParamViewer_DrawTree_16X16, True, Me.DisplayGraph)
      item.Font = GH_FontServer.NewFont(item.Font, FontStyle.Bold)
      Menu_AppendSeparator(menu)
      Me.Menu_AppendWireDisplay(menu)
      Me.Menu_AppendDisconnectWires(menu)
      Menu_AppendSeparator(menu)
    End Sub

    ''' <summary>
    ''' The flag is toggled and data is re-collected at once, so the graph tree is built or dropped
    ''' without waiting for a new solution. The canvas is then redrawn.
    ''' </summary>
    Public Sub Menu_ToggleDisplayClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.DisplayGraph = Not Me.DisplayGraph
      Me.CollectVolatileData_FromSources()
      Instances.RedrawCanvas()
    End Sub

#End Region

    Public Overrides Sub ClearData()

      ' Cached label points are dropped so the next redraw recomputes them from the new data.
      Me.DataPoints.Clear()

      MyBase.ClearData()
    End Sub

#Region "preview"

    ''' <summary>
    ''' The viewer can preview as soon as any source implements IGH_PreviewObject.
    ''' </summary>
    Friend ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        For s As Integer = 0 To Me.SourceCount - 1
          If TypeOf (Me.Sources(s)) Is IGH_PreviewObject Then Return True
        Next

        Return False
      End Get
    End Property

    ''' <summary>
    ''' Returns the union of the source clipping boxes, grown in Z to leave room for the labels
    ''' lifted above items. The growth is 5% of the box height, or 5% of the diagonal length when
    ''' the box is flat. For example, a flat 10x10 box has a diagonal of about 14.14, so Z grows by
    ''' about 0.71 each way.
    ''' </summary>
    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Dim bbox = BoundingBox.Empty
        For s As Integer = 0 To Me.SourceCount - 1
          Dim source = TryCast(Me.Sources(s), IGH_PreviewObject)
          bbox.Union(source.ClippingBox)
        Next
        bbox.Inflate(0, 0, If(bbox.Diagonal.Z < RhinoMath.ZeroTolerance, bbox.Diagonal.Length, bbox.Diagonal.Z) * 0.05)
        Return bbox
      End Get
    End Property

    ''' <summary>
    ''' Picks one representative point for an item. Nothing gives Point3d.Unset. Each known geometry
    ''' type uses a defined point on itself, such as a start point, origin or corner. Any other type
    ''' uses the top centre of the box, found by lifting the box centre by half its height.
    ''' </summary>
    Private Shared Function GetItemCenter(item As Object, bbox As BoundingBox) As Point3d
      If item Is Nothing Then
        Return Point3d.Unset
      End If

      Dim center As Point3d = bbox.Center()

      ' For a model object, the same rules are applied to its wrapped geometry, using the same
      ' box.
      If TypeOf item Is Rhinoceros.Model.ModelObject Then
        center = GetItemCenter(DirectCast(item, Rhinoceros.Model.ModelObject).Geometry, bbox)
      ElseIf TypeOf item Is GH_Point Then
        center = DirectCast(item, GH_Point).Value
      ElseIf TypeOf item Is GH_Plane Then
        center = DirectCast(item, GH_Plane).Value.Origin
      ElseIf TypeOf item Is GH_Line Then
        center = DirectCast(item, GH_Line).Value.From
      ElseIf TypeOf item Is GH_Rectangle Then
        center = DirectCast(item, GH_Rectangle).Value.PointAt(0)
      ElseIf TypeOf item Is GH_Box Then
        center = DirectCast(item, GH_Box).Value.PointAt(0, 0, 0)
      ElseIf TypeOf item Is GH_Circle Then
        center = DirectCast(item, GH_Circle).Value.PointAt(0)
      ElseIf TypeOf item Is GH_Arc Then
        center = DirectCast(item, GH_Arc).Value.StartPoint()
      ElseIf TypeOf item Is GH_Curve Then
        Dim curve As Rhino.Geometry.Curve = DirectCast(item, GH_Curve).Value
        center = If(curve IsNot Nothing, curve.PointAtStart, Point3d.Unset)
      ElseIf TypeOf item Is GH_Surface Then
        Dim srf As Rhino.Geometry.Brep = DirectCast(item, GH_Surface).Value
        Dim face As Rhino.Geometry.BrepFace = If(srf IsNot Nothing AndAlso srf.Faces.Count > 0, srf.Faces(0), Nothing)
        ' The first face is evaluated at the middle of each domain, or at the domain start in a
        ' direction where the face is closed.
        center = If(face IsNot Nothing, face.PointAt(If(face.IsClosed(0), face.Domain(0).T0, face.Domain(0).Mid), If(face.IsClosed(1), face.Domain(1).T0, face.Domain(1).Mid)), Point3d.Unset)
      ElseIf TypeOf item Is GH_Hatch Then
        Dim hatch As Rhino.Geometry.Hatch = DirectCast(item, GH_Hatch).Value
        ' For a hatch, the point on its plane closest to the box centre is used.
        center = If(hatch Is Nothing, Point3d.Unset, hatch.Plane.ClosestPoint(center))
      ElseIf TypeOf item Is GH_TextDot Then
        center = If(DirectCast(item, GH_TextDot).Value?.Point, Point3d.Unset)
      ElseIf TypeOf item Is GH_Centermark Then
        Dim cmark = DirectCast(item, GH_Centermark).Value
        center = If(cmark Is Nothing, Point3d.Unset, cmark.Plane.Origin)
      ElseIf TypeOf item Is GH_Dimension Then
        Dim [dim] As Rhino.Geometry.Dimension = DirectCast(item, GH_Dimension).Value
        ' For a dimension, the text position is mapped from its plane into world space.
        center = If([dim] Is Nothing, Point3d.Unset, [dim].Plane.PointAt([dim].TextPosition.X, [dim].TextPosition.Y))
      ElseIf TypeOf item Is GH_AnnotationBase Then
        Dim note As Rhino.Geometry.AnnotationBase = DirectCast(item, GH_AnnotationBase).Value
        center = If(note Is Nothing, Point3d.Unset, note.Plane.Origin)
      Else
        center += Vector3d.ZAxis * bbox.Diagonal.Z * 0.5
      End If

      Return center
    End Function

    ''' <summary>
    ''' Render preview geometry in wires.
    ''' </summary>
    Private Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires

      ' Locked viewers draw nothing.
      If Locked Then Return

      Try
        ' An identity model transform is pushed so labels are drawn in world coordinates. The
        ' Finally block pops it even if drawing throws.
        args.Display.PushModelTransform(Transform.Identity)

        Dim scale = args.Display.DpiScale

        Dim vport As RhinoViewport = args.Viewport

        Dim x = vport.CameraX
        Dim y = vport.CameraY
        ' A view counts as top-like when the camera Z axis lies within 0.1 degree of the world Z
        ' axis, in either direction.
        Dim top = vport.CameraZ.IsParallelTo(Vector3d.ZAxis, RhinoMath.ToRadians(0.1)) <> 0

        Dim wireColor As Color = If(Me.Attributes.Selected, args.WireColour_Selected, ApplicationSettings.AppearanceSettings.LockedObjectColor)
        Dim textSize As Double = 8.0

        ' Each label is in-view text centred on its point, on a capsule mask filled with the wire
        ' colour.
        Using lbl As New TextEntity() With {
            .TextHorizontalAlignment = TextHorizontalAlignment.Center,
            .TextVerticalAlignment = TextVerticalAlignment.Middle,
            .TextOrientation = TextOrientation.InView,
            .MaskEnabled = True,
            .MaskFrame = DimensionStyle.MaskFrame.CapsuleFrame,
            .MaskColorSource = DimensionStyle.MaskType.MaskColor,
            .MaskColor = wireColor
        }

          For i As Integer = 0 To Me.SourceCount - 1
            Dim source = TryCast(Me.Sources(i), IGH_PreviewObject)
            ' Sources without preview support, or whose box is outside the viewport, are skipped.
            If source Is Nothing OrElse Not vport.IsVisible(source.ClippingBox) Then
              Continue For
            End If

            Dim [structure] = Sources(i).VolatileData
            Dim rangeOfBranches As New Interval(0, [structure].PathCount - 1)
            For j As Integer = 0 To [structure].PathCount - 1
              If Not Attributes.Selected Then
                ' When not selected, the mask shades from black on the first branch to white on
                ' the last. With 5 paths, branch 2 gives 0.5 x 255, which is grey 127.
                Dim v = CInt(rangeOfBranches.NormalizedParameterAt(j) * 255)
                lbl.MaskColor = Color.FromArgb(v, v, v)
              End If

              ' Text is white on dark masks (brightness below 0.3) and black otherwise, so it
              ' stays readable.
              Dim branch_name_color = If(lbl.MaskColor.GetBrightness < .3,
                Color.White, Color.Black)

              Dim path = [structure].Paths(j)
              Dim branch = [structure].Branch(j)

              Dim dataPointsKey = (i, path)
              Dim branchCenters As Point3d?()

              ' A cache miss means this (source, path) pair is drawn for the first time, so its
              ' points must be computed and stored.
              Dim recalcDataPoints = (Not DataPoints.TryGetValue(dataPointsKey, branchCenters))

              If recalcDataPoints Then
                ' A new slot array sized to the branch is stored before it is filled, so slots for
                ' skipped items stay Nothing.
                branchCenters = New Point3d?(branch.Count - 1) {}
                DataPoints(dataPointsKey) = branchCenters
              End If

              Dim points As New List(Of Point3d)(branch.Count)
              For k As Integer = 0 To branch.Count - 1
                Dim p As Grasshopper.Kernel.IGH_PreviewData

                Dim center As Point3d

                Dim eyeScale As Double

                If recalcDataPoints Then
                  p = TryCast(branch(k), IGH_PreviewData)
                  ' Items without preview data, or with an invalid point, leave their slot empty
                  ' and get no label.
                  If p Is Nothing Then Continue For
                  Dim bbox = p.ClippingBox
                  center = GetItemCenter(p, bbox)
                  If Not center.IsValid Then Continue For

                  branchCenters(k) = center
                Else
                  If Not branchCenters(k).HasValue Then Continue For
                  center = branchCenters(k).Value
                End If

                ' GetWorldToScreenScale gives pixels per world unit at the point, and dividing by
                ' the DPI scale gives logical pixels. Dividing the text size by this keeps labels
                ' about 8 logical pixels high at any zoom. For example, 20 px per unit at DPI
                ' scale 2 gives 10, so the height is 0.8 units.
                eyeScale = 1.0
                vport.GetWorldToScreenScale(center, eyeScale)
                eyeScale /= scale

                ' The label text is the path followed by the item index, for example "{0;2}(3)".
                lbl.RichText = AnnotationBase.PlainTextToRtf(String.Format("{0}({1})", path, k))
                lbl.TextHeight = textSize / eyeScale
                ' Labels are lifted 1.5 text heights above the point. In top-like views a Z lift
                ' would not separate them on screen, so only a negligible offset is used.
                center.Z += lbl.TextHeight * If(top, Double.Epsilon, 1.5)

                ' The label plane uses the camera X and Y axes, so the text faces the viewer.
                lbl.Plane = New Plane(center, x, y)

                args.Display.DrawAnnotation(lbl, branch_name_color)

                points.Add(center)
              Next

              ' A dotted line needs at least two labelled items. It joins them in item order
              ' within the branch.
              If points.Count > 1 Then
                args.Display.DrawDottedPolyline(points, wireColor, False)
              End If
            Next
          Next
        End Using
      Finally
        args.Display.PopModelTransform()
      End Try

    End Sub

    ''' <summary>
    ''' Render preview geometry in shaded meshes.
    ''' </summary>
    Private Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes

    End Sub

#End Region

  End Class
End Namespace
