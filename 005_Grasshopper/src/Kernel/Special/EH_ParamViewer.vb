' Implements a floating viewer that accepts a single source parameter and shows the structure of
' that source's data tree rather than its data. On collection it stores one path item per source
' branch in its own volatile data. If tree drawing is on, it also grows a graphic branch from all
' the paths and solves its angles and distribution for the attributes to draw. Mouse handlers
' support two captured drags, scrolling by the attributes' scroll grip and resizing by the border;
' the operation is chosen on mouse down and applied on mouse move. The drawing flag and the scroll
' ratio are saved and restored alongside the base data.
#Region " Usings "

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.HTML

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Plugin

Imports GH_IO.Serialization

#End Region

Namespace Grasshopper.Kernel.Special

#Region " Parameter Viewer "

  Partial Public Class EH_ParamViewer
    Inherits EH_Param(Of EH_StructurePath)

#Region " Construciton "

    ''' <summary>
    ''' The tree layout angles are set once for the class and passed unchanged to SolveLeafAngles on
    ''' every rebuild.
    ''' </summary>
    Shared Sub New()
      tree_angle = 1.5707964F
      tree_spread = 2.3561945F
      leaf_angle = 0.17453292F
    End Sub

    ''' <summary>
    ''' Installs viewer-specific attributes, whose scroll bar and grip rectangles the mouse handlers
    ''' read; an assertion fires if attributes were already created.
    ''' </summary>
    Public Overrides Function CreateStandAloneAttributes() As Boolean
      If Not (MyBase.Attributes Is Nothing) Then
        ASSERT_Util.ASSERT(New Guid("{3AE034D4-AD01-45fa-A736-A3A89905A58E}"), "Attributes already exist")
      End If

      MyBase.m_Attributes = New EH_ParamViewerAttributes(Me)
      Return True
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{72A29B54-2E48-474b-A400-D2124C4EDF79}")
      End Get
    End Property

    Public Overrides ReadOnly Property Icon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ParamViewer
      End Get
    End Property

    ''' <summary>
    ''' Returns floating regardless of bForceRecompute.
    ''' </summary>
    Public Overrides ReadOnly Property Kind(Optional ByVal bForceRecompute As Boolean = False) As EH_ParamKind
      Get
        Return EH_ParamKind.floating
      End Get
    End Property

#End Region

#Region " Members "

    Dim m_graphic_tree As EH_GraphicBranch                '' Geometric representation of underlying tree.
    Dim m_graphic_args As EH_GraphicTreeDisplayArgs       '' Geometric parameters on how to draw this tree.
    Dim m_display_graph As Boolean                        '' Whether the tree graph is drawn.
    ''' <summary>
    ''' Scroll position as a ratio, kept between 0 and 1 by ScrollRatio.
    ''' </summary>
    Dim m_scroll As Double

#End Region

#Region " Properties "

    ''' <summary>
    ''' Stays Nothing until a collection runs with tree drawing on and at least one path present.
    ''' </summary>
    Public ReadOnly Property GraphicTree() As EH_GraphicBranch
      Get
        Return m_graphic_tree
      End Get
    End Property

    Public ReadOnly Property GraphicTreeArgs() As EH_GraphicTreeDisplayArgs
      Get
        Return m_graphic_args
      End Get
    End Property

    ''' <summary>
    ''' Setting this alone does not rebuild the tree; Menu_ToggleDisplayClicked recollects after
    ''' flipping it.
    ''' </summary>
    Public Property DisplayGraph() As Boolean
      Get
        Return m_display_graph
      End Get
      Set(ByVal value As Boolean)
        m_display_graph = value
      End Set
    End Property

    Public Property ScrollRatio() As Double
      Get
        Return m_scroll
      End Get
      Set(ByVal value As Double)
        m_scroll = value
        ' Clamped to the range 0 to 1: 1.3 becomes 1 and -0.2 becomes 0.
        m_scroll = Math.Min(m_scroll, 1)
        m_scroll = Math.Max(m_scroll, 0)
      End Set
    End Property

#End Region

#Region " Functionality "

    Public Overrides Sub AddSource(ByVal nSource As IEH_Param)
      ' Routes to the indexed overload so that both entry points enforce the single-source rule.
      Me.AddSource(nSource, 0)
    End Sub

    Public Overrides Sub AddSource(ByVal nSource As IEH_Param, ByVal AtIndex As Integer)
      ' Re-adding the current sole source does nothing, avoiding a disconnect followed by a
      ' reconnect.
      If Sources.Count = 1 AndAlso Sources.Item(0) Is nSource Then Return     '' Ignore.

      ' Any other source replaces all existing ones; the requested index is ignored and the new
      ' source always goes in at 0.
      Me.RemoveAllSources()                             '' Clear existing data.
      MyBase.AddSource(nSource, 0)                      '' Add data at location 0. No restriction is put on the Insertion index.
    End Sub

    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Each collection rebuilds from scratch, resetting the graphic tree and volatile data first.
      m_graphic_tree = Nothing
      VolatileData.Clear()

      Dim pTree_Control As New EH_TreeBuilder()

      For Each pSource As IEH_Param In Sources
        ' Each source is made to collect first so that its phase and paths are current before they
        ' are read.
        pSource.CollectData()
        Select Case pSource.Phase
          ' A source that is still computing is skipped, as are sources in any phase not listed
          ' here.
          Case EH_SolutionPhase.Computing
            '' attempted infinite loop. Ignore it for now.
          Case EH_SolutionPhase.Collected, EH_SolutionPhase.Computed
            If pSource.VolatileData.PathCount = 0 Then Continue For

            For S As Integer = 0 To pSource.VolatileData.PathCount - 1
              Dim pPath As EH_Path = pSource.VolatileData.Path(S)
              ' Each branch path becomes one EH_StructurePath item appended under a single path
              ' built from index 0. For example, a source with branches {0;0} and {0;1} yields two
              ' items in that one branch. The same path is also fed to the tree builder.
              m_VolatileData.Append(New EH_StructurePath(pPath), New EH_Path(0))
              pTree_Control.AddPathRecursive(pPath)
            Next S
          Case Else

        End Select
      Next pSource

      '' Build parameter viewer tree
      If DisplayGraph Then
        ' Paths come from the builder, not from the volatile data, and the graphic tree is built
        ' only while drawing is enabled.
        Dim _paths As List(Of EH_Path) = pTree_Control.AllPaths

        ' With no paths the layout is still expired before returning.
        If _paths Is Nothing OrElse _paths.Count = 0 Then
          MyBase.m_Attributes.ExpireLayout()
          Return
        End If

        ' Order matters here. The tree is grown from the paths first, then angles are solved into
        ' a fresh args object. The maxPathLength read from those args afterwards sets the
        ' distribution step; a maximum of 4 gives 0.25.
        m_graphic_tree = New EH_GraphicBranch
        m_graphic_tree.GrowTree(_paths)
        m_graphic_args = New EH_GraphicTreeDisplayArgs()
        m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, m_graphic_args)
        m_graphic_tree.Distribute_Phylogenetic(1 / m_graphic_args.maxPathLength)
      End If

      '' Expire layout of object
      MyBase.m_Attributes.ExpireLayout()
    End Sub

    Protected Overrides Sub CollectVolatileData_Custom()
      ' This collection path only clears the graphic tree and the volatile data.
      m_graphic_tree = Nothing
      VolatileData.Clear()
    End Sub

#End Region

#Region " UI "

    Public Overrides Function RespondToMouseDown(ByVal sender As GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As GUI.Canvas.EH_ObjectResponse
      Select Case e.Button
        Case MouseButtons.Left
          '' Check scroll box
          Dim _scroll_box As RectangleF = CType(Me.m_Attributes, EH_ParamViewerAttributes).ScrollGripRec
          ' A hit on the scroll grip starts a scroll drag and remembers the start point and ratio,
          ' so later moves apply offsets relative to them.
          If Not _scroll_box.IsEmpty AndAlso _scroll_box.Contains(e.CanvasLocation) Then
            Me.m_scroll_start = e.CanvasLocation
            Me.m_scroll_value = Me.ScrollRatio
            Me.m_mouse_operation = EH_PanelMouseOperation.Scroll
            Return EH_ObjectResponse.Capture
          End If

          ' Border regions 6 units wide start a resize; Setup receives the start point and a 60 by
          ' 40 size.
          Dim pBorders As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Me.Attributes.BoundingBox, 6)
          For Each pBorder As EH_BorderComponent In pBorders
            If pBorder.Region.Contains(e.CanvasLocation) Then
              Me.m_sizing_border = New EH_ResizeBorderComponent(pBorder)
              Me.m_sizing_border.Setup(Me.Attributes, e.CanvasLocation, New Size(60, 40))
              Me.m_mouse_operation = EH_PanelMouseOperation.Resize
              Return EH_ObjectResponse.Capture
            End If
          Next pBorder

          ' A left click anywhere else resets the operation, and the event is returned as ignored.
          Me.m_mouse_operation = EH_PanelMouseOperation.None
      End Select

      Return EH_ObjectResponse.Ignore
    End Function

    Public Overrides Function RespondToMouseMove(ByVal sender As GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As GUI.Canvas.EH_ObjectResponse
      Select Case e.Button

        Case MouseButtons.None
          '' No mouse button pressed.

          '' Check Scroll Grip
          Dim _grip As RectangleF = CType(Me.m_Attributes, EH_ParamViewerAttributes).ScrollGripRec
          ' Hovering over the grip keeps the default cursor and claims the event without capture.
          If Not _grip.IsEmpty AndAlso _grip.Contains(e.CanvasLocation) Then
            sender.Cursor = Cursors.Default
            Return EH_ObjectResponse.HandledButNoCaptureRequired
          End If

          '' Check border.
          Dim _borders As List(Of GUI.Canvas.EH_BorderComponent) = GUI.Canvas.EH_BorderComponent.CreateBorderComponents(Me.Attributes.BoundingBox, EH_Attributes.radius)
          For Each _border As GUI.Canvas.EH_BorderComponent In _borders
            If _border.Region.Contains(e.CanvasLocation) Then
              sender.Cursor = _border.Size_Cursor
              ' A region whose index is None still sets its cursor but does not claim the event.
              If _border.Index = Canvas.EH_BorderIndex.None Then Return EH_ObjectResponse.Ignore
              Return EH_ObjectResponse.HandledButNoCaptureRequired
            End If
          Next _border

          Return EH_ObjectResponse.Ignore

        Case MouseButtons.Left
          '' Operations that work off the left mouse button.

          If m_mouse_operation = EH_PanelMouseOperation.Scroll AndAlso Not Single.IsNaN(m_scroll_start.X) Then
            '' Scroll operation.
            Dim _attr As EH_ParamViewerAttributes = CType(Attributes, EH_ParamViewerAttributes)
            ' The offset is measured from the drag start, not from the previous move, and divided
            ' by the free travel of the grip. With a bar of 200 and a grip of 40, dragging 80 down
            ' adds 0.5 to the starting ratio, which ScrollRatio then clamps.
            Dim dy As Single = e.CanvasY - m_scroll_start.Y
            Dim scroll As Single
            Dim scroll_length As Single

            scroll_length = _attr.ScrollBarRec.Height - _attr.ScrollGripRec.Height
            scroll = dy / scroll_length

            Me.ScrollRatio = m_scroll_value + scroll

            ' Expiring the layout and regenerating the canvas make the new scroll position visible
            ' at once.
            Me.Attributes.ExpireLayout()
            sender.Regen()

            Return EH_ObjectResponse.HandledButNoCaptureRequired

          ElseIf m_mouse_operation = EH_PanelMouseOperation.Resize AndAlso Not (m_sizing_border Is Nothing) Then
            '' Resize operation.
            Dim _bbox As RectangleF
            Dim _pivot As PointF

            ' Solve returns new bounds and pivot through its reference arguments; both are applied
            ' before the layout is expired.
            m_sizing_border.Solve(e.CanvasLocation, _bbox, _pivot)
            Me.Attributes.Pivot = _pivot
            Me.Attributes.BoundingBox = _bbox
            Me.Attributes.ExpireLayout()

            sender.Regen()

            Return EH_ObjectResponse.HandledButNoCaptureRequired

          End If

        Case Else
      End Select

      '' No interaction has been used.
      Return EH_ObjectResponse.Ignore
    End Function

#End Region

#Region " Help "

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim _pFormatter As New GUI.HTML.EH_HtmlFormatter(Me)
      _pFormatter.Title = MyBase.Name

      ' Text diagram for the help page; it goes through ReplaceBoxDrawingCodes before being placed
      ' inside a code block.
      Dim tree As String = _
       "~~~~~~~~~~5 <BR>" & lf & _
       "~~4~~~~~~~● <BR>" & lf & _
       "~~●~~~3~~~●~~~~~~~3 <BR>" & lf & _
       "~~●~~~●~~~●~~~2~~~● <BR>" & lf & _
       "~~●~~~●~~~●~~~●~~~● <BR>" & lf & _
       "~~●~~~●~~~●~~~●~~~● <BR>" & lf & _
       "~~║~~~║~~~║~~~║~~~║ <BR>" & lf & _
       "~~║~{0;1}~║~{0;3}~║ <BR>" & lf & _
       "~~║~~~║~~~║~~~║~~~║ <BR>" & lf & _
       "{0;0}~║~{0;2}~║~{0;4} <BR>" & lf & _
       "~~╚═══╩═══╬═══╩═══╝ <BR>" & lf & _
       "~~~~~~~~~~║ <BR>" & lf & _
       "~~~~~~~~~{0} <BR>" & lf & _
       "~~~~~~~~~~║ <BR>" & lf & _
       "~~~----───╨────----"

      _pFormatter.Description = _
       "As of Grasshopper 0.6, data can be stored in hierarchical structures not dissimilar to a branching tree. " & _
       "Data is still stored in lists, but each list now has a 'path', which is a series of indices that describe the position of the data branch inside the tree. <BR><BR>" & lf & _
       "For example, if we divide 5 curves by length, each curve might give us a different amount of division points. " & _
       "All 4 points that originate from the first curve will be stored in a branch at path {0;0} and all 5 points that originate from the third curve will be stored at path {0;2} : <BR><BR>" & lf & _
       "<code>" & EH_HtmlFormatter.ReplaceBoxDrawingCodes(tree) & "</code> <BR><BR>" & lf & _
       "Note that Branch {0} contains no data and is thus omitted from the data structure. <BR>" & lf & _
       "The representation of this data tree in the param viewer will be: <BR>" & lf & _
       "<code>" & lf & _
       "Structure (Paths = 5) <BR>" & lf & _
       "path {0;0} (N = 4) <BR>" & lf & _
       "path {0;1} (N = 3) <BR>" & lf & _
       "path {0;2} (N = 5) <BR>" & lf & _
       "path {0;3} (N = 2) <BR>" & lf & _
       "path {0;4} (N = 3) <BR> </code>"

      _pFormatter.ContactURI = "contact@developer.example"
      ' Matches AddSource, which keeps only the newest connection.
      _pFormatter.AddRemark("Param viewers can only be connected to a single input. If you try and add more inputs, only the newest one will be kept.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      Return _pFormatter.HtmlFormat()
    End Function

#End Region

#Region " Menus "

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        ' Returns False for this viewer.
        Return False
      End Get
    End Property

    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      Dim pItem As ToolStripMenuItem
      ' The Draw Tree item is shown checked according to DisplayGraph and set in bold.
      pItem = Menu_AppendGenericMenuItem(iMenu, "Draw Tree", New EventHandler(AddressOf Menu_ToggleDisplayClicked), My.Resources.ParamViewer_DrawTree, Nothing, True, Me.DisplayGraph)
      pItem.Font = New Font(pItem.Font, FontStyle.Bold)
      Menu_AppendSeparator(iMenu)
      Menu_AppendDisconnectAll(iMenu)
      Menu_AppendSeparator(iMenu)
    End Sub

    Private Sub Menu_ToggleDisplayClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.DisplayGraph = Not Me.DisplayGraph
      ' Recollects at once so the graphic tree is built or dropped to match the new flag, then
      ' redraws the canvas.
      Me.CollectVolatileData_FromSources()
      EH_InstanceServer.RegenCanvas()
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As GUI.Canvas.EH_ObjectResponse
      ' Double-clicking behaves exactly like the Draw Tree menu item.
      Me.Menu_ToggleDisplayClicked(Nothing, Nothing)
      Return EH_ObjectResponse.HandledButNoCaptureRequired
    End Function

#End Region

#Region " Serialization "

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The viewer settings are written before the base data.
      writer.SetBoolean("DisplayGraph", Me.DisplayGraph)
      writer.SetDouble("ScrollRatio", Me.ScrollRatio)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Defaults are reset first, so a file without these keys loads with drawing off and the
      ' scroll at 0.
      Me.DisplayGraph = False
      Me.ScrollRatio = 0.0

      ' TryGet writes straight into the fields, so the value read is not passed through
      ' ScrollRatio's clamp.
      reader.TryGetBoolean("DisplayGraph", m_display_graph)
      reader.TryGetDouble("ScrollRatio", m_scroll)

      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

#End Region

End Namespace
