' Shows the branch structure of a single incoming data tree rather than its values. On collection
' it asks each source to collect, stores one GH_StructurePath per branch path in its own volatile
' data, and records the same paths in a GH_TreeBuilder. When DisplayGraph is on, those paths grow
' a GH_GraphicBranch whose leaf angles and spacing are solved, so the attributes object can draw
' it. The attributes also read GraphicTree, GraphicTreeArgs and ScrollRatio. The context-menu
' toggle flips DisplayGraph, recollects and redraws. Write and Read persist the two settings
' before handing off to the base parameter.
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel
Imports System.Drawing
Imports System.IO
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports System.Linq
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Parameter viewers visualize data trees, but are optimized for larger data structures than
  ''' Trees or Data params.
  ''' </summary>
  Public Class GH_ParamViewer
    Inherits GH_Param(Of GH_StructurePath)

    ''' <summary>
    ''' Built only when DisplayGraph is on and at least one path was gathered. It is reset to
    ''' Nothing at the start of every collection, so readers must handle Nothing.
    ''' </summary>
    Protected m_graphic_tree As GH_GraphicBranch
    ''' <summary>
    ''' Filled in by SolveLeafAngles; its maxPathLength then sets the distribution step. It is not
    ''' cleared when the graph is switched off, so it may hold the args from the last drawn tree.
    ''' </summary>
    Protected m_graphic_args As GH_GraphicTreeDisplayArgs

    ''' <summary>
    ''' Shared by every viewer and given in radians: the trunk points at pi/2 (90°), branches fan
    ''' over 3pi/4 (135°), and leaves use a 10° angle. All three are passed unchanged to
    ''' SolveLeafAngles.
    ''' </summary>
    Private Shared tree_angle As Single = CSng(Math.PI / 2)
    Private Shared tree_spread As Single = CSng(Math.PI / 4 * 3)
    Private Shared leaf_angle As Single = CSng(Math.PI / 180 * 10)

    ''' <summary>
    ''' Both settings round-trip through Write and Read.
    ''' </summary>
    Protected m_display_graph As Boolean
    Protected m_scroll As Double

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ParamViewer"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Param Viewer", "Viewer", "A viewer for data structures.", "Params", "Util"))

      m_display_graph = False
      m_scroll = 0.0

      ' Being optional lets a viewer sit unconnected without reporting missing input. Tree access
      ' delivers the whole structure rather than item by item.
      Me.Optional = True
      Me.Access = GH_ParamAccess.tree
    End Sub

    ''' <summary>
    ''' Creates a new instance of the attributes for this ParamViewer.
    ''' </summary>
    ''' <remarks>Overriding this method is only required in the case of customized attributes.</remarks>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ParamViewerAttributes(Me)
    End Sub

#Region " Hard-coded properties "
    ''' <summary>
    ''' ComponentGuid for parameter viewers is hard-coded.
    ''' This guarantees that all param viewers are automatically registered as 
    ''' "loadable" topological elements in CAPS, and that param viewer references 
    ''' in 3rd party components are guaranteed to be maintained across sessions.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{72A29B54-2E48-474b-A400-D2124C4EDF79}")
      End Get
    End Property

    ''' <summary>
    ''' This object is a primary object.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ParamViewer_24x24
      End Get
    End Property

    ''' <summary>
    ''' Param viewers are floating parameters.
    ''' </summary>
    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
#End Region

#Region " Properties "
    ''' <summary>
    ''' Access the graphic tree data directly.
    ''' Use this I/O carefully.
    ''' </summary>
    Public ReadOnly Property GraphicTree() As GH_GraphicBranch
      Get
        Return m_graphic_tree
      End Get
    End Property

    ''' <summary>
    ''' Access the graphic tree display arguments.
    ''' Use this I/O carefully.
    ''' </summary>
    Public ReadOnly Property GraphicTreeArgs() As GH_GraphicTreeDisplayArgs
      Get
        Return m_graphic_args
      End Get
    End Property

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
        ' Clamps into the range [0, 1]. For example, 1.4 becomes 1.0 and -0.2 becomes 0.0.
        m_scroll = Math.Min(m_scroll, 1.0)
        m_scroll = Math.Max(m_scroll, 0.0)
      End Set
    End Property
#End Region

    ''' <summary>
    ''' Add a source parameter to the list of sources for this ParamViewer.
    ''' </summary>
    ''' <param name="source"></param>
    Public Overrides Sub AddSource(ByVal source As IGH_Param)
      ' The index is irrelevant because the viewer keeps only one source; it always goes in at
      ' position 0.
      Me.AddSource(source, 0)
    End Sub

    ''' <summary>
    ''' Add a source parameter to the list of sources for this ParamViewer.
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="index">Ignored for ParamViewers</param>
    Public Overrides Sub AddSource(ByVal source As IGH_Param, ByVal index As Integer)
      ' Reconnecting the source that is already the only one does nothing. This avoids a remove
      ' and re-add and skips the layout adjustment below.
      If (Sources.Count = 1) AndAlso (Sources(0) Is source) Then Return

      ' Clearing every existing source first keeps the one-input rule, so the newest source
      ' replaces the old one.
      RemoveAllSources()
      MyBase.AddSource(source, 0)

      ' The layout is adjusted only while a wire drag is the active canvas interaction.
      ' Connections made any other way leave the layout alone. The cast relies on CreateAttributes
      ' having installed GH_ParamViewerAttributes.
      If (Attributes IsNot Nothing) Then
        If (Instances.ActiveCanvas IsNot Nothing) Then
          Dim mode As IGH_MouseInteraction = Instances.ActiveCanvas.ActiveInteraction
          If (mode Is Nothing) Then Return
          If (TypeOf mode Is GH_WireInteraction) Then
            CType(Attributes, GH_ParamViewerAttributes).AdjustLayout()
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Collects data from the source
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Both the graphic tree and the volatile data are cleared before gathering, so nothing from
      ' a previous solution survives if the sources now yield no paths.
      m_graphic_tree = Nothing
      VolatileData.Clear()

      Dim my_paths As New GH_TreeBuilder()

      For Each source As IGH_Param In Sources
        ' The source must collect before its phase is read. Only Collected or Computed sources
        ' contribute, and a source still Computing adds nothing.
        source.CollectData()

        Select Case source.Phase
          Case GH_SolutionPhase.Collected, GH_SolutionPhase.Computed
            If (source.VolatileData.PathCount = 0) Then Continue For

            For i As Integer = 0 To source.VolatileData.PathCount - 1
              Dim path As GH_Path = source.VolatileData(i)

              ' Only the branch path is kept, not the items it holds. For example, a source with
              ' branches {0;0} and {0;1} adds two structure paths here.
              m_data.Append(New GH_StructurePath(path))
              ' The builder gathers the paths whose AllPaths list later seeds the graphic tree.
              my_paths.AddPathRecursive(path)
            Next

          Case GH_SolutionPhase.Computing

        End Select
      Next

      If (DisplayGraph) Then

        Dim all_paths As List(Of GH_Path) = my_paths.AllPaths
        ' With no paths, no graphic tree is built and m_graphic_tree stays Nothing from the reset
        ' above. Both exits also skip the ExpireLayout call at the end.
        If (all_paths Is Nothing) Then Exit Sub
        If (all_paths.Count = 0) Then Return

        m_graphic_tree = New GH_GraphicBranch()
        m_graphic_tree.GrowTree(all_paths)

        m_graphic_args = New GH_GraphicTreeDisplayArgs
        ' Leaf angles must be solved before distributing, because that step fills
        ' m_graphic_args.maxPathLength.
        m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, m_graphic_args)
        ' The step is the reciprocal of the longest path length. For example, a longest path of 4
        ' gives a step of 0.25.
        m_graphic_tree.Distribute_Phylogenetic(1.0 / m_graphic_args.maxPathLength)

      End If

      ' Expiring the layout lets the attributes resize to match the new path list or graph.
      Attributes.ExpireLayout()
    End Sub

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Persistent data is not used for display, so the viewer simply empties itself in this case.
      m_graphic_tree = Nothing
      VolatileData.Clear()
    End Sub

#Region " Help Interface "
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As New GH_HtmlFormatter(Me)
      html.Title = Me.Name

      ' A text diagram of the example tree. ReplaceBoxDrawingCodes converts it before it is
      ' wrapped in a code block.
      Dim tree As String = _
        "~~~~~~~~~~5 <BR>" & Environment.NewLine & _
        "~~4~~~~~~~● <BR>" & Environment.NewLine & _
        "~~●~~~3~~~●~~~~~~~3 <BR>" & Environment.NewLine & _
        "~~●~~~●~~~●~~~2~~~● <BR>" & Environment.NewLine & _
        "~~●~~~●~~~●~~~●~~~● <BR>" & Environment.NewLine & _
        "~~●~~~●~~~●~~~●~~~● <BR>" & Environment.NewLine & _
        "~~║~~~║~~~║~~~║~~~║ <BR>" & Environment.NewLine & _
        "~~║~{0;1}~║~{0;3}~║ <BR>" & Environment.NewLine & _
        "~~║~~~║~~~║~~~║~~~║ <BR>" & Environment.NewLine & _
        "{0;0}~║~{0;2}~║~{0;4} <BR>" & Environment.NewLine & _
        "~~╚═══╩═══╬═══╩═══╝ <BR>" & Environment.NewLine & _
        "~~~~~~~~~~║ <BR>" & Environment.NewLine & _
        "~~~~~~~~~{0} <BR>" & Environment.NewLine & _
        "~~~~~~~~~~║ <BR>" & Environment.NewLine & _
        "~~~----───╨────----" & Environment.NewLine

      html.Description = "As of Grasshopper 0.6, data can be stored in hierarchical structures not " & _
                         "dissimilar to a branching tree. Data is still stored in lists, but each list " & _
                         "now has a 'path', which is a series of indices that describe the position of " & _
                         "the data branch inside the tree. <BR><BR>" & Environment.NewLine

      html.Description = html.Description & _
                         "For example, if we divide 5 curves by length, each curve might give us a " & _
                         "different amount of division points. All 4 points that originate from the " & _
                         "first curve will be stored in a branch at path {0;0} and all 5 points that " & _
                         "originate from the third curve will be stored at path {0;2} : <BR><BR>" & Environment.NewLine

      html.Description = html.Description & "<code>" & GH_HtmlFormatter.ReplaceBoxDrawingCodes(tree) & "</code> <BR><BR>" & Environment.NewLine

      html.Description = html.Description & "Note that Branch {0} contains no data and is thus omitted from the data structure. <BR>" & Environment.NewLine

      html.Description = html.Description & _
                         "The representation of this data tree in the param viewer will be: <BR>" & Environment.NewLine & _
                         "<code>" & Environment.NewLine & _
                         "Structure (Paths = 5) <BR>" & Environment.NewLine & _
                         "path {0;0} (N = 4) <BR>" & Environment.NewLine & _
                         "path {0;1} (N = 3) <BR>" & Environment.NewLine & _
                         "path {0;2} (N = 5) <BR>" & Environment.NewLine & _
                         "path {0;3} (N = 2) <BR>" & Environment.NewLine & _
                         "path {0;4} (N = 3) <BR> </code>"

      html.ContactURI = "developer@viewer.example"
      ' This remark matches AddSource, which drops all existing sources before connecting the new
      ' one.
      html.AddRemark("Param viewers can only be connected to a single input. If you try and add more inputs, only the newest one will be kept.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property

#Region " UI Methods "
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' The checked state mirrors DisplayGraph, and the item is drawn bold to mark it as the
      ' viewer's main option.
      Dim draw_item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Draw Tree", AddressOf Menu_ToggleDisplayClicked, My.Resources.Res_ContextMenu.ParamViewer_DrawTree_16X16, _
                                                                                                                                               True, _
                                                                                                                                               DisplayGraph)
      draw_item.Font = GH_FontServer.NewFont(draw_item.Font, FontStyle.Bold)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
    End Sub

    Public Sub Menu_ToggleDisplayClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      DisplayGraph = Not DisplayGraph
      ' Collecting again at once builds or discards the graphic tree without waiting for a new
      ' solution, and the redraw shows the result.
      CollectVolatileData_FromSources()
      Instances.RedrawCanvas()
    End Sub
#End Region

#Region " IO methods "
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' These key names must match the ones Read looks up.
      writer.SetBoolean("DisplayGraph", DisplayGraph)
      writer.SetDouble("ScrollRatio", ScrollRatio)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set first so a file without these keys loads with the graph off and the
      ' scroll at zero.
      DisplayGraph = False
      ScrollRatio = 0.0

      reader.TryGetBoolean("DisplayGraph", m_display_graph)
      ' Writing straight into the field skips the ScrollRatio setter, so a stored value is not
      ' clamped on load.
      reader.TryGetDouble("ScrollRatio", m_scroll)

      Return MyBase.Read(reader)
    End Function
#End Region
  End Class


End Namespace
