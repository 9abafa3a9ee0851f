' Shows the path structure of a single upstream parameter and can optionally build a graph of it.
' AddSource always replaces any existing source with the new one. CollectVolatileData_FromSources
' runs in this order: it clears the old data, turns every path of the source into a
' GH_StructurePath item, and feeds the same paths into a GH_TreeBuilder. When DisplayGraph is on,
' it then grows and lays out a GH_GraphicBranch. The branch and its display args are cached in
' fields and exposed read-only for the attributes to draw. The Draw Tree menu item flips
' DisplayGraph and rebuilds at once, and Write and Read persist DisplayGraph and ScrollRatio under
' matching keys.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports System.Windows.Forms
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Object that does nothing but expose the contents of its input
  ''' to the user. This is not necessarily to be used as a control
  ''' parameter, but rather as a visualisation option.
  ''' </summary>
  Public Class GH_ParamViewer
    Inherits GH_Param(Of Kernel.Types.GH_StructurePath)

    ''' <summary>
    ''' Radians passed to SolveLeafAngles: the tree angle is π/2 (90°), the spread is 3π/4 (135°)
    ''' and the leaf angle is π/18 (10°).
    ''' </summary>
    Private Shared ReadOnly tree_angle As Single = CSng(Math.PI / 2.0)
    Private Shared ReadOnly tree_spread As Single = CSng(Math.PI / 2.0 + Math.PI / 4.0)
    Private Shared ReadOnly leaf_angle As Single = CSng(Math.PI / 18.0)

#Region " Construction Methods "
    ''' <summary>
    ''' Initializes a new instance of the Grasshopper.Kernel.Special.GH_ParamViewer class, including all default values.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Param Viewer", "Viewer", _
                                            "A viewer for data structures.", _
                                            "Params", "Special"))
      ' The input is optional and is read as a whole tree, so every branch path of the source
      ' reaches the collection step.
      [Optional] = True
      Access = GH_ParamAccess.tree
    End Sub
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ParamViewerAttributes(Me)
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{72A29B54-2E48-474b-A400-D2124C4EDF79}")
      End Get
    End Property
#End Region

#Region " Properties "
    ''' <summary>
    ''' Always exposed in secondary parameter panel.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    ''' <summary>
    ''' 24x24 icon for the floating ParamViewer object.
    ''' </summary>
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ParamViewer_24x24
      End Get
    End Property
    ''' <summary>
    ''' Always Floating.
    ''' </summary>
    Public Overrides ReadOnly Property Kind() As Grasshopper.Kernel.GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    ''' <summary>
    ''' Get the cached graphic tree.
    ''' </summary>
    Public ReadOnly Property GraphicTree() As GH_GraphicBranch
      Get
        Return m_graphic_tree
      End Get
    End Property
    ''' <summary>
    ''' Get the cached disaply args.
    ''' </summary>
    Public ReadOnly Property GraphicTreeArgs() As GH_GraphicTreeDisplayArgs
      Get
        Return m_graphic_args
      End Get
    End Property
    ''' <summary>
    ''' Retrieve current draw-tree setting.
    ''' </summary>
    Public Property DisplayGraph() As Boolean
      Get
        Return m_display_graph
      End Get
      Set(ByVal value As Boolean)
        m_display_graph = value
      End Set
    End Property
    ''' <summary>
    ''' Retrieve current ratio setting.
    ''' </summary>
    Public Property ScrollRatio() As Double
      Get
        Return m_scroll
      End Get
      Set(ByVal value As Double)
        m_scroll = value
        ' Clamps the value to the range 0 to 1, so 1.5 is stored as 1.0 and -0.2 as 0.0.
        m_scroll = Math.Min(m_scroll, 1.0)
        m_scroll = Math.Max(m_scroll, 0.0)
      End Set
    End Property
#End Region

#Region " Source Management "
    ''' <summary>
    ''' Viewer only connects to a single source type at the same time.
    ''' </summary>
    Public Overrides Sub AddSource(ByVal nSource As IGH_Param)
      Me.AddSource(nSource, 0)
    End Sub
    ''' <summary>
    ''' Viewer only connects to a single source type at the same time.
    ''' </summary>
    Public Overrides Sub AddSource(ByVal nSource As IGH_Param, ByVal AtIndex As Integer)
      ' If the same parameter is already the only source, nothing changes, which avoids removing
      ' and re-adding the wire.
      If Me.Sources.Count = 1 AndAlso Me.Sources(0) Is nSource Then Return
      Me.RemoveAllSources()
      ' AtIndex is ignored, and the new source always goes in at index 0 after every old source is
      ' removed.
      MyBase.AddSource(nSource, 0)
    End Sub
    ''' <summary>
    ''' Flatten data from all given sources.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' The cached graph is dropped first, so an early return or a graph-off state never leaves a
      ' stale tree for the attributes.
      m_graphic_tree = Nothing

      VolatileData.Clear()
      Dim [structure] As New GH_TreeBuilder()

      For Each source As IGH_Param In Sources
        ' The source is asked to collect its data before its phase is checked, so its VolatileData
        ' is current.
        source.CollectData()
        Select Case source.Phase
          ' Only sources in the Collected or Computed phase contribute; any other phase adds
          ' nothing.
          Case GH_SolutionPhase.Collected, GH_SolutionPhase.Computed
            If source.VolatileData.PathCount = 0 Then Continue For
            For i As Integer = 0 To source.VolatileData.PathCount - 1
              Dim p As GH_Path = source.VolatileData(i)

              ' Each branch path becomes one data item, so a source with 5 branches yields 5
              ' items, whatever the branch contents.
              m_data.Append(New Kernel.Types.GH_StructurePath(p))
              [structure].AddPathRecursive(p)
            Next
          Case Else
        End Select
      Next

      If (DisplayGraph) Then
        Dim paths As List(Of GH_Path) = [structure].AllPaths
        ' With no paths, the layout is still expired and the method returns with m_graphic_tree
        ' left Nothing, so no graph is drawn.
        If (paths Is Nothing OrElse paths.Count = 0) Then Attributes.ExpireLayout() : Return

        'Construct helper.
        m_graphic_tree = New GH_GraphicBranch()
        m_graphic_tree.GrowTree(paths)

        'Build tree.
        m_graphic_args = New GH_GraphicTreeDisplayArgs
        ' The display args are filled in by SolveLeafAngles, and the next line reads maxPathLength
        ' from them, so this call must come first.
        m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, m_graphic_args)
        ' The distribution step is the reciprocal of the longest path length; for example, a
        ' maximum length of 4 gives 0.25.
        m_graphic_tree.Distribute_Phylogenetic(1.0 / m_graphic_args.maxPathLength)

      End If

      ' Expiring the layout lets the attributes re-measure the object for the new content.
      Attributes.ExpireLayout()
      
    End Sub
    ''' <summary>
    ''' Provide custom data.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      ' Custom data leaves the viewer empty and without a graph.
      m_graphic_tree = Nothing
      VolatileData.Clear()
    End Sub
#End Region

#Region " Overrides "
    ''' <summary>
    ''' Override the HTML help with our own special tags.
    ''' </summary>
    ''' <returns></returns>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = Me.Name
      ' Text sketch of a sample tree; it is passed through ReplaceBoxDrawingCodes before being
      ' placed inside the code block below.
      Dim example As String = "~~~~~~~~~~5 <BR>" & Global_Proc.lf & _
           "~~4~~~~~~~● <BR>" & Global_Proc.lf & _
           "~~●~~~3~~~●~~~~~~~3 <BR>" & Global_Proc.lf & _
           "~~●~~~●~~~●~~~2~~~● <BR>" & Global_Proc.lf & _
           "~~●~~~●~~~●~~~●~~~● <BR>" & Global_Proc.lf & _
           "~~●~~~●~~~●~~~●~~~● <BR>" & Global_Proc.lf & _
           "~~║~~~║~~~║~~~║~~~║ <BR>" & Global_Proc.lf & _
           "~~║~{0;1}~║~{0;3}~║ <BR>" & Global_Proc.lf & _
           "~~║~~~║~~~║~~~║~~~║ <BR>" & Global_Proc.lf & _
           "{0;0}~║~{0;2}~║~{0;4} <BR>" & Global_Proc.lf & _
           "~~╚═══╩═══╬═══╩═══╝ <BR>" & Global_Proc.lf & _
           "~~~~~~~~~~║ <BR>" & Global_Proc.lf & _
           "~~~~~~~~~{0} <BR>" & Global_Proc.lf & _
           "~~~~~~~~~~║ <BR>" & Global_Proc.lf & _
           "~~~----───╨────----" & Global_Proc.lf
      html.Description = "As of Grasshopper 0.6, data can be stored in hierarchical " & _
                         "structures not dissimilar to a branching tree. Data is " & _
                         "still stored in lists, but each list now has a 'path', " & _
                         "which is a series of indices that describe the position " & _
                         "of the data branch inside the tree. <BR><BR>" & Global_Proc.lf & _
                         "For example, if we divide 5 curves by length, each curve " & _
                         "might give us a different amount of division points. All 4 " & _
                         "points that originate from the first curve will be stored " & _
                         "in a branch at path {0;0} and all 5 points that originate from " & _
                         "the third curve will be stored at path {0;2} : <BR><BR>" & Global_Proc.lf & _
                         "<code>" & GH_HtmlFormatter.ReplaceBoxDrawingCodes(example) & "</code> <BR><BR>" & Global_Proc.lf & _
                         "Note that Branch {0} contains no data and is thus omitted " & _
                         "from the data structure. <BR>" & Global_Proc.lf & _
                         "The representation of this data tree in the param viewer will be: <BR>" & Global_Proc.lf & _
                         "<code>" & Global_Proc.lf & _
                         "Structure (Paths = 5) <BR>" & Global_Proc.lf & _
                         "path {0;0} (N = 4) <BR>" & Global_Proc.lf & _
                         "path {0;1} (N = 3) <BR>" & Global_Proc.lf & _
                         "path {0;2} (N = 5) <BR>" & Global_Proc.lf & _
                         "path {0;3} (N = 2) <BR>" & Global_Proc.lf & _
                         "path {0;4} (N = 3) <BR> </code>"
      html.ContactURI = "help@viewer.example"
      ' The remark describes the replace-on-add behaviour of AddSource.
      html.AddRemark("Param viewers can only be connected to a single input. If " & _
                     "you try and add more inputs, only the newest one will be kept.", _
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function
#End Region

#Region " IconCapableUI Not Supported Currently "
    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

#Region " Menus and IO "
    ''' <summary>
    ''' Add custom menu items.
    ''' </summary>
    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      ' The check mark mirrors the current DisplayGraph value, and the item is shown in bold.
      Dim tmi As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, "Draw Tree", AddressOf Menu_ToggleDisplayClicked, My.Resources.Res_ContextMenu.ParamViewer_DrawTree_16X16, Nothing, True, DisplayGraph)
      tmi.Font = New System.Drawing.Font(tmi.Font, Drawing.FontStyle.Bold)

      Menu_AppendSeparator(iMenu)

      Menu_AppendDisconnectAll(iMenu)

      Menu_AppendSeparator(iMenu)
    End Sub
    Public Sub Menu_ToggleDisplayClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      DisplayGraph = Not DisplayGraph
      ' Collection runs again right away, so the graph is built or discarded without waiting for a
      ' new solution, and then the canvas is redrawn.
      CollectVolatileData_FromSources()
      GH_InstanceServer.RegenCanvas()
    End Sub
    ''' <summary>
    ''' Save as C-binary data.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' These key names must match those that Read looks for.
      writer.SetBoolean("DisplayGraph", DisplayGraph)
      writer.SetDouble("ScrollRatio", ScrollRatio)

      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Read from C-binary data.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Defaults are reset first, so a file without these keys loads with the graph off and the
      ' scroll at 0.
      DisplayGraph = False
      ScrollRatio = 0.0

      ' TryGet writes straight into the fields, so the scroll value read from the file is stored
      ' without the setter's 0 to 1 clamp.
      reader.TryGetBoolean("DisplayGraph", m_display_graph)
      reader.TryGetDouble("ScrollRatio", m_scroll)

      Return MyBase.Read(reader)
    End Function
#End Region

#Region " Members "
    ''' <summary>
    ''' The cached graph is rebuilt only during collection from sources, and stays Nothing whenever
    ''' DisplayGraph is off or there are no paths.
    ''' </summary>
    Private m_graphic_tree As GH_GraphicBranch 'Graphic tree.
    Private m_graphic_args As GH_GraphicTreeDisplayArgs 'Graphic properties.
    Private m_display_graph As Boolean = False
    Private m_scroll As Double = 0.0R
#End Region

  End Class
End Namespace
