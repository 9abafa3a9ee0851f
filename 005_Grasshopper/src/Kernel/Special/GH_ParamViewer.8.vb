' Shows the branch structure of a data tree: it collects the path of every branch from its single
' input and, when asked, lays those paths out as a drawable branching graph.
' CollectVolatileData_FromSources is the central step. It rebuilds the path list and, if
' DisplayGraph is set, grows a GH_GraphicBranch and solves its angles and spacing, which the
' attributes class then reads through GraphicTree and GraphicTreeArgs. Toggling the menu item
' reruns that collection right away. DisplayGraph and ScrollRatio are saved and restored with the
' document.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Special
    Public Class GH_ParamViewer
        Inherits GH_Param(Of GH_StructurePath)

#Region "Octopus Constants"
        ''' <summary>
        ''' Angles in radians passed to SolveLeafAngles: tree_angle is π/2 (90°), tree_spread is
        ''' 3π/4 (135°) and leaf_angle is 10° (about 0.1745).
        ''' </summary>
        Private Shared tree_angle As Single = CSng(Math.PI / 2.0F)
        Private Shared tree_spread As Single = CSng(3.0F * Math.PI / 4.0F)
        Private Shared leaf_angle As Single = CSng(10.0F * Math.PI / 180.0F)
#End Region

#Region "Member Variables"
        Private m_display_graph As Boolean = False
        ''' <summary>
        ''' Layout results produced by SolveLeafAngles, including maxPathLength; replaced on every
        ''' graph rebuild.
        ''' </summary>
        Private m_graphic_args As GH_GraphicTreeDisplayArgs
        ''' <summary>
        ''' Drawable graph of the collected paths. It stays Nothing whenever the graph is off or no
        ''' paths were collected, so readers of GraphicTree must expect Nothing.
        ''' </summary>
        Private m_graphic_tree As GH_GraphicBranch
        Private m_scroll As Double = 0.0
#End Region

#Region "Constructors"
        Public Sub New()
            ' Optional input so an unconnected viewer raises no missing-data warning; tree access
            ' makes the whole structure arrive at once rather than item by item.
            MyBase.New(New GH_InstanceDescription("Param Viewer", "Viewer", "A viewer for data structures.", "Params", "Special"), False)
            Me.Optional = True
            Me.Access = GH_ParamAccess.tree
        End Sub
#End Region

#Region "Overrides"
        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ParamViewerAttributes(Me)
        End Sub
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{72A29B54-2E48-474b-A400-D2124C4EDF79}")
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_ParamViewer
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
        ''' Clamped to the range 0 to 1 on set: 1.4 is stored as 1 and -0.2 as 0.
        ''' </summary>
        Public Property ScrollRatio() As Double
            Get
                Return m_scroll
            End Get
            Set(ByVal value As Double)
                m_scroll = value
                m_scroll = Math.Min(m_scroll, 1)
                m_scroll = Math.Max(m_scroll, 0)
            End Set
        End Property
        ''' <summary>
        ''' Routes through the indexed overload so the single-input rule below applies to both entry
        ''' points.
        ''' </summary>
        Public Overrides Sub AddSource(ByVal nSource As IGH_Param)
            Me.AddSource(nSource, 0)
        End Sub
        ''' <summary>
        ''' Keeps at most one source. Re-adding the current sole source returns early without
        ''' disconnecting it. Any other source replaces all existing ones and always goes to index
        ''' 0, whatever AtIndex says.
        ''' </summary>
        Public Overrides Sub AddSource(ByVal nSource As IGH_Param, ByVal AtIndex As Integer)
            If (Me.Sources.Count = 1 AndAlso Me.Sources.Item(0) Is nSource) Then Exit Sub
            Me.RemoveAllSources()
            MyBase.AddSource(nSource, 0)
        End Sub
        Protected Overrides Sub CollectVolatileData_FromSources()
            ' The old graph and data are dropped first, so an early exit below leaves an empty,
            ' consistent state.
            Me.m_graphic_tree = Nothing
            Me.VolatileData.Clear()
            Dim tree_builder As New GH_TreeBuilder()
            For Each item As IGH_Param In Me.Sources
                ' Each source is made to collect before its phase is read, so its data is current
                ' for this solution.
                item.CollectData()
                Select Case item.Phase
                    ' Only sources that have finished collecting or computing contribute. A source
                    ' still computing adds nothing.
                    Case GH_SolutionPhase.Collected, GH_SolutionPhase.Computed
                        If item.VolatileData.PathCount <> 0 Then
                            For k As Integer = 0 To item.VolatileData.PathCount - 1
                                Dim data_path As GH_Path = item.VolatileData.Path(k)
                                ' Only the path of each branch is stored, never the items inside
                                ' it. The same path also feeds the tree builder for the graph.
                                MyBase.m_VolatileData.Append(New GH_StructurePath(data_path))
                                tree_builder.AddPathRecursive(data_path)
                            Next
                        End If
                    Case GH_SolutionPhase.Computing
                End Select
            Next
            If Me.DisplayGraph Then
                Dim paths As List(Of GH_Path) = tree_builder.AllPaths
                ' With no paths there is nothing to draw. The layout is still expired so the
                ' attributes resize to the empty state before leaving.
                If paths Is Nothing Then Me.Attributes.ExpireLayout() : Exit Sub
                If paths.Count = 0 Then Me.Attributes.ExpireLayout() : Return
                Me.m_graphic_tree = New GH_GraphicBranch()
                Me.m_graphic_tree.GrowTree(paths)
                Me.m_graphic_args = New GH_GraphicTreeDisplayArgs()
                ' Must run before Distribute_Phylogenetic, because it fills m_graphic_args, whose
                ' maxPathLength sets the spacing step.
                Me.m_graphic_tree.SolveLeafAngles(tree_angle, tree_spread, leaf_angle, Me.m_graphic_args)
                ' The step is the reciprocal of the longest path length: for a longest path of 4
                ' indices, each level is spaced 0.25.
                Me.m_graphic_tree.Distribute_Phylogenetic((1 / Me.m_graphic_args.maxPathLength))
            End If
            ' Expired in every path through this method, because the viewer's size depends on the
            ' number of paths and on whether the graph is shown.
            Me.Attributes.ExpireLayout()
        End Sub
        ''' <summary>
        ''' Reached when the viewer has no sources. No local data exists, so the output is simply
        ''' emptied.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_Custom()
            Me.m_graphic_tree = Nothing
            Me.VolatileData.Clear()
        End Sub
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html_format As New GH_HtmlFormatter(Me)
            html_format.Title = Me.Name

            ' Text diagram of a sample tree for the help page; its box-drawing markers are
            ' converted when inserted into the description.
            Dim sMotif As String = "~~~~~~~~~~5 <BR>" & Global_Proc.lf & "~~4~~~~~~~● <BR>" & Global_Proc.lf & "~~●~~~3~~~●~~~~~~~3 <BR>" & Global_Proc.lf & "~~●~~~●~~~●~~~2~~~● <BR>" & Global_Proc.lf & "~~●~~~●~~~●~~~●~~~● <BR>" & Global_Proc.lf & "~~●~~~●~~~●~~~●~~~● <BR>" & Global_Proc.lf & "~~║~~~║~~~║~~~║~~~║ <BR>" & Global_Proc.lf & "~~║~{0;1}~║~{0;3}~║ <BR>" & Global_Proc.lf & "~~║~~~║~~~║~~~║~~~║ <BR>" & Global_Proc.lf & "{0;0}~║~{0;2}~║~{0;4} <BR>" & Global_Proc.lf & "~~╚═══╩═══╬═══╩═══╝ <BR>" & Global_Proc.lf & "~~~~~~~~~~║ <BR>" & Global_Proc.lf & "~~~~~~~~~{0} <BR>" & Global_Proc.lf & "~~~~~~~~~~║ <BR>" & Global_Proc.lf & "~~~----───╨────----" & Global_Proc.lf


            With html_format
                .Description = "As of Grasshopper 0.6, data can be stored in hierarchical structures not dissimilar to a branching tree. " & _
                    "Data is still stored in lists, but each list now has a 'path', which is a series of indices that describe the position " & _
                    "of the data branch inside the tree. <BR><BR>" & Global_Proc.lf & _
                "For example, if we divide 5 curves by length, each curve might give us a different amount of division points. " & _
                    "All 4 points that originate from the first curve will be stored in a branch at path {0;0} and all 5 points " & _
                    "that originate from the third curve will be stored at path {0;2} : <BR><BR>" & Global_Proc.lf & _
                    "<code>" & GH_HtmlFormatter.ReplaceBoxDrawingCodes(sMotif) & "</code> <BR><BR>" & Global_Proc.lf & _
                    "Note that Branch {0} contains no data and is thus omitted from the data structure. <BR>" & Global_Proc.lf & _
                    "The representation of this data tree in the param viewer will be: <BR>" & Global_Proc.lf & _
                    "<code>" & Global_Proc.lf & _
                    "Structure (Paths = 5) <BR>" & Global_Proc.lf & _
                    "path {0;0} (N = 4) <BR>" & Global_Proc.lf & _
                    "path {0;1} (N = 3) <BR>" & Global_Proc.lf & _
                    "path {0;2} (N = 5) <BR>" & Global_Proc.lf & _
                    "path {0;3} (N = 2) <BR>" & Global_Proc.lf & _
                    "path {0;4} (N = 3) <BR> </code>"
                .ContactURI = "support@plugin-vendor.example"
                .AddRemark("Param viewers can only be connected to a single input. If you try and add more inputs, only the newest one will be kept.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            End With
            Return html_format.HtmlFormat
        End Function
        Public Overrides ReadOnly Property IconCapableUI() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As ToolStripDropDown)
            ' The item's checked state mirrors DisplayGraph, and clicking it calls
            ' Menu_ToggleDisplayClicked.
            Dim mnu_tit As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, "Draw Tree", AddressOf Menu_ToggleDisplayClicked, My.Resources.ParamViewer_DrawTree, Nothing, True, Me.DisplayGraph)
            mnu_tit.Font = New Font(mnu_tit.Font, FontStyle.Bold)
            Menu_AppendSeparator(iMenu)
            Menu_AppendDisconnectAll(iMenu)
            Menu_AppendSeparator(iMenu)
        End Sub
        ''' <summary>
        ''' Recollects right after flipping the flag, so the graph is built or discarded before the
        ''' canvas redraws, without waiting for a new solution.
        ''' </summary>
        Public Sub Menu_ToggleDisplayClicked(ByVal sender As Object, ByVal e As EventArgs)
            Me.DisplayGraph = Not (Me.DisplayGraph)
            Me.CollectVolatileData_FromSources()
            GH_InstanceServer.RegenCanvas()
        End Sub
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' Both settings are written before the base data so Read can find them under the same
            ' keys.
            writer.SetBoolean("DisplayGraph", Me.DisplayGraph)
            writer.SetDouble("ScrollRatio", Me.ScrollRatio)
            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Defaults are set first so that files lacking either key still load with the graph
            ' off and the scroll at the top. Found values are written straight into the fields.
            Me.DisplayGraph = False
            Me.ScrollRatio = 0
            reader.TryGetBoolean("DisplayGraph", Me.m_display_graph)
            reader.TryGetDouble("ScrollRatio", Me.m_scroll)
            Return MyBase.Read(reader)
        End Function

#End Region

    End Class
End Namespace
