' Implements a floating, optional, tree-access parameter that shows the path structure of a single
' source instead of its items. During collection it asks the source to collect, copies each path
' of the source's volatile data into its own data as a structure path, and feeds the same paths to
' a tree builder. When drawing is on, those paths are grown into a graphic branch. Its leaf angles
' and phylogenetic spacing are solved into display arguments that the attributes class reads
' through GraphicTree and GraphicTreeArgs. The draw flag and scroll ratio persist through Write
' and Read, and the menu toggle reruns collection and redraws the canvas.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Represents a Grasshopper Data Tree Viewer, which specializes in visualizing Data Tree Structure.
  ''' </summary>
  Public Class GH_ParamViewer
    Inherits GH_Param(Of GH_StructurePath)

    ''' <summary>
    ''' Rebuilt on each collection and left Nothing when drawing is off or there are no paths, so
    ''' readers of GraphicTree must handle Nothing.
    ''' </summary>
    Private m_graphic_tree As GH_GraphicBranch
    ''' <summary>
    ''' Filled by SolveLeafAngles, and its maxPathLength sets the phylogenetic step. A collection
    ''' that draws nothing does not replace it, so it keeps the arguments of the last tree that was
    ''' drawn.
    ''' </summary>
    Private m_graphic_args As GH_GraphicTreeDisplayArgs
    Private m_display_graph As Boolean = False
    Private m_scroll As Double = 0
    ''' <summary>
    ''' Shared angles in radians: the tree starts at pi/2 with a fan of 3pi/4, and leaves are spaced
    ''' by pi/180 * 10, which is 10 degrees.
    ''' </summary>
    Private Shared tree_angle As Single = CSng(Math.PI / 2)
    Private Shared tree_spread As Single = CSng(3 * Math.PI / 4)
    Private Shared leaf_angle As Single = CSng(Math.PI / 180) * 10.0F

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("参数查看器", "Viewer", "数据结构的查看器.", "Params", "Util"))
      ' Tree access hands over the whole source structure with its paths, which is what the viewer
      ' lists.
      Me.Optional = True
      Me.Access = GH_ParamAccess.tree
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

    Public Property ScrollRatio() As Double
      Get
        Return m_scroll
      End Get
      Set(ByVal value As Double)
        ' The value is clamped to 0..1, so 1.7 is stored as 1 and -0.2 as 0.
        m_scroll = value
        m_scroll = Math.Min(m_scroll, 1)
        m_scroll = Math.Max(m_scroll, 0)
      End Set
    End Property

    Public Overrides Sub AddSource(ByVal source As IGH_Param)
      ' Index 0 is passed, but the overload below ignores the index anyway.
      Me.AddSource(source, 0)
    End Sub

    Public Overrides Sub AddSource(ByVal source As IGH_Param, ByVal index As Integer)
      ' Reconnecting the current single source does nothing. Any other source replaces all
      ' existing ones, so at most one wire stays connected.
      If Sources.Count = 1 AndAlso Sources(0) Is source Then Return
      RemoveAllSources()
      MyBase.AddSource(source, 0)
      ' Layout is adjusted only when the active canvas's current interaction is a wire
      ' interaction.
      If ((Not Attributes Is Nothing) AndAlso (Not Instances.ActiveCanvas Is Nothing)) Then
        Dim iinteraction As IGH_MouseInteraction = Instances.ActiveCanvas.ActiveInteraction
        If iinteraction IsNot Nothing AndAlso TypeOf iinteraction Is GH_WireInteraction Then
          CType(Me.Attributes, GH_ParamViewerAttributes).AdjustLayout()
        End If
      End If
    End Sub


    Protected Overrides Sub CollectVolatileData_FromSources()

      ' Clearing first means a source that ends outside the Collected or Computed phase, or has no
      ' paths, leaves the viewer empty with no stale graphic.
      m_graphic_tree = Nothing
      MyBase.VolatileData.Clear()

      Dim builder As New GH_TreeBuilder

      For Each source As IGH_Param In Me.Sources
        source.CollectData()
        ' Both accepted phases jump to the shared label, and any other phase skips this source.
        Select Case source.Phase
          Case GH_SolutionPhase.Collected
            GoTo SHORTCUT
          Case GH_SolutionPhase.Computed
            GoTo SHORTCUT
          Case Else : Continue For
        End Select

SHORTCUT:
        If (source.VolatileData.PathCount = 0) Then Continue For

        For p As Integer = 0 To source.VolatileData.PathCount - 1
          Dim path As GH_Path = source.VolatileData.Path(p)
          ' Only the path is stored here, wrapped as a GH_StructurePath. The source's items are
          ' not copied.
          m_data.Append(New GH_StructurePath(path))
          ' The builder receives the same paths, so the drawn tree matches the listed structure.
          builder.AddPathRecursive(path)
        Next
      Next

      If (Me.DisplayGraph = True) Then
        Dim allPaths As List(Of GH_Path) = builder.AllPaths
        ' With no paths there is nothing to grow. Layout still expires so the attributes refresh,
        ' and m_graphic_tree stays Nothing.
        If allPaths Is Nothing OrElse allPaths.Count = 0 Then
          Attributes.ExpireLayout()
          Exit Sub
        End If

        m_graphic_tree = New GH_GraphicBranch()
        m_graphic_tree.GrowTree(allPaths)

        m_graphic_args = New GH_GraphicTreeDisplayArgs()
        ' Angles must be solved before distribution, because that step reads maxPathLength from
        ' the arguments filled here.
        m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, m_graphic_args)

        ' The step is the reciprocal of the longest path length, so a maxPathLength of 4 gives
        ' 0.25.
        m_graphic_tree.Distribute_Phylogenetic(1 / m_graphic_args.maxPathLength)
      End If

      ' Expired on every collection so the attributes recompute from the new paths and the new
      ' graphic tree.
      Attributes.ExpireLayout()

    End Sub

    Protected Overrides Sub CollectVolatileData_Custom()
      ' For data not taken from sources, the viewer clears both its data and its graphic and shows
      ' nothing.
      m_graphic_tree = Nothing
      VolatileData.Clear()
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Builds the help page from a box-drawing diagram converted by ReplaceBoxDrawingCodes, a
      ' listing of how that tree appears in the viewer, and a remark that only the newest
      ' connection is kept.
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = Name
      Dim tree As String = "~~~~~~~~~~5 <BR>" + Environment.NewLine +
                           "~~4~~~~~~~● <BR>" + Environment.NewLine +
                           "~~●~~~3~~~●~~~~~~~3 <BR>" + Environment.NewLine +
                           "~~●~~~●~~~●~~~2~~~● <BR>" + Environment.NewLine +
                           "~~●~~~●~~~●~~~●~~~● <BR>" + Environment.NewLine +
                           "~~●~~~●~~~●~~~●~~~● <BR>" + Environment.NewLine +
                           "~~║~~~║~~~║~~~║~~~║ <BR>" + Environment.NewLine +
                           "~~║~{0;1}~║~{0;3}~║ <BR>" + Environment.NewLine +
                           "~~║~~~║~~~║~~~║~~~║ <BR>" + Environment.NewLine +
                           "{0;0}~║~{0;2}~║~{0;4} <BR>" + Environment.NewLine +
                           "~~╚═══╩═══╬═══╩═══╝ <BR>" + Environment.NewLine +
                           "~~~~~~~~~~║ <BR>" + Environment.NewLine +
                           "~~~~~~~~~{0} <BR>" + Environment.NewLine +
                           "~~~~~~~~~~║ <BR>" + Environment.NewLine +
                           "~~~----───╨────----" + Environment.NewLine
      html.Description = "从Grasshopper 0.6开始，数据可以存储在与分枝树不相似的分层结构中。数据仍然存储在列表中，但是每个列表现在都有一个““路径””，它是描述数据分枝在树中的位置的一系列索引。<BR> <BR>" + Environment.NewLine +
                         "例如，若我们按长度分隔5条曲线，每条曲线可能会给我们不同的分隔点数量。 来自第一条曲线的全部4个点将存储在路径为{0; 0}的分枝中，源自第三条曲线的全部5个点将存储在路径为{0; 2}:<BR> <BR>" + Environment.NewLine +
                         "<code>" + GH_HtmlFormatter.ReplaceBoxDrawingCodes(tree) + "</code> <BR><BR>" + Environment.NewLine +
                         "请注意，分枝{0}不包含数据，因此从数据结构中省略。<BR>" + Environment.NewLine +
                         "在参数查看器中的这个数据树的表示将是:<BR>" + Environment.NewLine +
                         "<code>" + Environment.NewLine +
                         "结构(路径 = 5) <BR>" + Environment.NewLine +
                         "路径{0;0} (N = 4) <BR>" + Environment.NewLine +
                         "路径{0;1} (N = 3) <BR>" + Environment.NewLine +
                         "路径{0;2} (N = 5) <BR>" + Environment.NewLine +
                         "路径{0;3} (N = 2) <BR>" + Environment.NewLine +
                         "路径 {0;4} (N = 3) <BR> </code>"
      html.ContactURI = "https://forum.example/"
      html.AddRemark("参数查看器的输入端只能连接到单个输出端。若你尝试连接更多的输出端，则只保留最新输入的数据.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' The check state mirrors DisplayGraph, and the item text is set in bold.
      Dim mnu As System.Windows.Forms.ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "绘制树(&D)", AddressOf Menu_ToggleDisplayClicked, My.Resources.Res_ContextMenu.ParamViewer_DrawTree_16X16, True, DisplayGraph)
      mnu.Font = GH_FontServer.NewFont(mnu.Font, FontStyle.Bold)
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)
    End Sub

    Public Sub Menu_ToggleDisplayClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.DisplayGraph = Not Me.DisplayGraph
      ' Recollects immediately, so the graphic tree is built or dropped to match the new flag
      ' before the canvas redraws.
      CollectVolatileData_FromSources()
      Instances.RedrawCanvas()
    End Sub

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' These keys must match the ones Read looks for.
      writer.SetBoolean("DisplayGraph", Me.DisplayGraph)
      writer.SetDouble("ScrollRatio", Me.ScrollRatio)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set first so a file without these keys loads with drawing off and the scroll
      ' at zero.
      Me.DisplayGraph = False
      Me.ScrollRatio = 0
      reader.TryGetBoolean("DisplayGraph", m_display_graph)
      reader.TryGetDouble("ScrollRatio", m_scroll)
      Return MyBase.Read(reader)
    End Function

  End Class


End Namespace
