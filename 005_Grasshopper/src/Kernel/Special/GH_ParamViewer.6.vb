' Shows the branch structure of whatever single source feeds it, not that source's values. When
' data is collected, every path in the source's volatile data becomes one GH_StructurePath item.
' If tree drawing is on, those paths also go to a tree builder, and its path list grows a
' GH_GraphicBranch using the fixed angles in the shared fields. The attributes object reads
' GraphicTree, GraphicTreeArgs and ScrollRatio to draw, and its layout is expired after each
' collection. The context menu toggles drawing and recollects at once, and DisplayGraph and
' ScrollRatio are saved with the document.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq
Imports System.Linq.Expressions
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Special

  Public Class GH_ParamViewer
    Inherits GH_Param(Of GH_StructurePath)

    ''' <summary>
    ''' Tree access hands over the whole source tree in one collection, and Optional keeps an
    ''' unconnected viewer from being treated as missing required input.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("参数查看器", "Viewer", "数据结构的查看器。", "Params", "Util"))
      [Optional] = True
      Access = GH_ParamAccess.tree
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ParamViewerAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{72A29B54-2E48-474b-A400-D2124C4EDF79}")
      End Get
    End Property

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

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public ReadOnly Property GraphicTree() As GH_GraphicBranch
      Get
        Return m_graphic_tree
      End Get
    End Property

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

    ''' <summary>
    ''' The setter clamps to the range 0 to 1, so assigning 1.4 stores 1.0 and assigning -0.2 stores
    ''' 0.0.
    ''' </summary>
    Public Property ScrollRatio() As Double
      Get
        Return m_scroll
      End Get
      Set(ByVal value As Double)
        m_scroll = value
        m_scroll = Math.Min(m_scroll, 1.0)
        m_scroll = Math.Max(m_scroll, 0.0)
      End Set
    End Property

    Public Overrides Sub AddSource(ByVal source As IGH_Param)
      AddSource(source, 0)
    End Sub

    ''' <summary>
    ''' The requested index is ignored, because the viewer keeps at most one source and always
    ''' inserts it at position 0.
    ''' </summary>
    Public Overrides Sub AddSource(ByVal source As IGH_Param, ByVal index As Integer)

      ' When the same source is already the only one, the method returns early, so the wire is not
      ' removed, re-added or laid out again.
      If (Sources.Count = 1) AndAlso (Object.ReferenceEquals(Sources(0), source)) Then Return

      Me.RemoveAllSources()
      MyBase.AddSource(source, 0)

      ' The layout is adjusted only while a wire drag is the active canvas interaction. The cast
      ' relies on CreateAttributes having installed GH_ParamViewerAttributes.
      If (Not Me.Attributes Is Nothing) Then
        If (Not Instances.ActiveCanvas Is Nothing) Then
          Dim mode As IGH_MouseInteraction = Instances.ActiveCanvas.ActiveInteraction
          If (Not mode Is Nothing) Then
            If (TypeOf mode Is GH_WireInteraction) Then
              DirectCast(Me.Attributes, GH_ParamViewerAttributes).AdjustLayout()
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Each path of each source adds one item. For example, a source holding paths {0;0} through
    ''' {0;4} yields five GH_StructurePath items, whatever the number of values in each branch.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      m_graphic_tree = Nothing
      Me.VolatileData.Clear()

      Dim builder As New GH_TreeBuilder
      For Each src As IGH_Param In Me.Sources
        src.CollectData()
        ' Only sources in the Collected or Computed phase add anything; Failed, Blank and
        ' Computing sources are passed over without error.
        Select Case src.Phase
          Case GH_SolutionPhase.Failed
          Case GH_SolutionPhase.Blank
          Case GH_SolutionPhase.Computing
          Case GH_SolutionPhase.Collected, GH_SolutionPhase.Computed
            If src.VolatileData.PathCount <> 0 Then
              For j As Integer = 0 To src.VolatileData.PathCount - 1
                Dim raw As GH_Path = src.VolatileData.Path(j)
                m_data.Append(New GH_StructurePath(raw))
                builder.AddPathRecursive(raw)
              Next
            End If
        End Select
      Next

      ' When drawing is off, m_graphic_tree keeps the Nothing assigned above, so the attributes
      ' get no tree to draw.
      If (Me.DisplayGraph = True) Then
        Dim paths As List(Of GH_Path) = builder.AllPaths
        ' With no paths there is nothing to grow, so the layout is expired and the method leaves
        ' with no graphic tree.
        If (paths Is Nothing) OrElse (paths.Count = 0) Then
          Me.Attributes.ExpireLayout()
          Exit Sub
        End If

        m_graphic_tree = New GH_GraphicBranch
        m_graphic_tree.GrowTree(paths)
        m_graphic_args = New GH_GraphicTreeDisplayArgs
        ' The shared angle fields and a fresh args object go in, and the args come back filled,
        ' including maxPathLength, which the next line needs.
        m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, m_graphic_args)
        ' The step is the reciprocal of the longest path length; a maximum length of 4 gives a
        ' step of 0.25.
        m_graphic_tree.Distribute_Phylogenetic(1.0 / m_graphic_args.maxPathLength)
      End If

      Me.Attributes.ExpireLayout()

    End Sub

    ''' <summary>
    ''' Data assigned directly rather than from a wire produces no structure display: both the tree
    ''' and the collected items are cleared.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_graphic_tree = Nothing
      Me.VolatileData.Clear()
    End Sub

    ''' <summary>
    ''' Builds the help page from a formatted ASCII tree and the viewer representation of the same
    ''' example data.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim sb As New GUI.HTML.GH_HtmlFormatter(Me)
      sb.Title = Name

      Dim btree As String = _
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

      sb.Description = String.Concat( _
        "从Grasshopper 0.6开始，数据可以存储在与分枝树不相似的分层结构中。数据仍然存储在列表中，但是每个列表现在都有一个““路径””，它是描述数据分枝在树中的位置的一系列索引。<BR> <BR>" & Environment.NewLine & _
        "例如，如果我们按长度分割5条曲线，每条曲线可能会给我们不同的分割点数量。 来自第一条曲线的全部4个点将存储在路径为{0; 0}的分枝中，源自第三条曲线的全部5个点将存储在路径为{0; 2}：<BR> <BR>" & Environment.NewLine & _
        "<code>" & GUI.HTML.GH_HtmlFormatter.ReplaceBoxDrawingCodes(btree) & "</code> <BR><BR>" & Environment.NewLine & _
        "请注意，分枝{0}不包含数据，因此从数据结构中省略。<BR>" & Environment.NewLine & _
        "在参数查看器中的这个数据树的表示将是：<BR>" & Environment.NewLine & _
        "<code>" & Environment.NewLine & _
        "结构(路径 = 5) <BR>" & Environment.NewLine & _
        "路径{0;0} (N = 4) <BR>" & Environment.NewLine & _
        "路径{0;1} (N = 3) <BR>" & Environment.NewLine & _
        "路径{0;2} (N = 5) <BR>" & Environment.NewLine & _
        "路径 {0;3} (N = 2) <BR>" & Environment.NewLine & _
        "路径 {0;4} (N = 3) <BR> </code>")

      sb.ContactURI = "support@vendor.example"
      sb.AddRemark("参数查看器的输入端只能连接到单个输出端。若你尝试连接更多的输出端，则只保留最新输入的数据。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

      Return sb.HtmlFormat
    End Function

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' The check mark mirrors DisplayGraph, and the item is made bold so it stands out from the
      ' wire items below it.
      Dim m_item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "绘制树(&D)", AddressOf Menu_ToggleDisplayClicked, My.Resources.Res_ContextMenu.ParamViewer_DrawTree_16X16, True, Me.DisplayGraph)
      m_item.Font = GH_FontServer.NewFont(m_item.Font, FontStyle.Bold)

      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
    End Sub

    ''' <summary>
    ''' Recollecting here builds or drops the graphic tree at once, without waiting for a new
    ''' solution, and the redraw then shows the result.
    ''' </summary>
    Public Sub Menu_ToggleDisplayClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.DisplayGraph = Not (Me.DisplayGraph)
      Me.CollectVolatileData_FromSources()
      Instances.RedrawCanvas()
    End Sub

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("DisplayGraph", Me.DisplayGraph)
      writer.SetDouble("ScrollRatio", Me.ScrollRatio)
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Defaults are set first, so a file without these keys loads with drawing off and a scroll
    ''' ratio of 0.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.DisplayGraph = False
      Me.ScrollRatio = 0.0
      reader.TryGetBoolean("DisplayGraph", m_display_graph)
      reader.TryGetDouble("ScrollRatio", m_scroll)
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' These values are handed to SolveLeafAngles for every tree drawn; tree_angle is 90 degrees in
    ''' radians.
    ''' </summary>
    Shared tree_angle As Single = CSng(Math.PI * 0.5)
    Shared tree_spread As Single = CSng(Math.PI * 0.75) '2.36 rad is 135.0 degrees 
    Shared leaf_angle As Single = CSng(10.0 * Math.PI / 180.0) '0.175 rad is 10 degrees or 0.17453 radians

    Private m_display_graph As Boolean = False
    ''' <summary>
    ''' Set only when DisplayGraph is on and the sources produced at least one path; otherwise it
    ''' stays Nothing.
    ''' </summary>
    Private m_graphic_tree As GH_GraphicBranch
    Private m_graphic_args As GH_GraphicTreeDisplayArgs
    Private m_scroll As Double = 0.0
  End Class

End Namespace
