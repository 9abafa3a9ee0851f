Imports System
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper.Plugin
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Graphs
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special

#Region "Param coder"
    ''' <summary>
    ''' Floating number parameter that remaps every collected value through the chosen graph. With
    ''' no graph, values pass through unchanged.
    ''' </summary>
    Public Class EH_GraphMapper
        Inherits EH_Param(Of EH_Number)
        Implements IEH_StateAwareObject

#Region "constructor; destructor"
        Public Sub New()
            MyBase.New(New EH_InstanceDescription("Graph Mapper", "Graph", "Represents a numeric mapping function", "Params", "Special"), False)
        End Sub
        Public Overrides Function CreateStandAloneAttributes() As Boolean
            If (Not Me.Attributes Is Nothing) Then ASSERT(New Guid("{57DAB3B0-0AEF-41a5-B7D9-B88CAB5BB0FD}"), "Attributes already exist")

            m_Attributes = New EH_GraphMapperAttributes(Me)

            Return True
        End Function
#End Region

#Region "properties"
        Public Property Container() As EH_GraphContainer
            Get
                Return m_container
            End Get
            Set(ByVal value As EH_GraphContainer)
                ' Assigning the same container is a no-op, so the handler is never attached twice.
                If (value Is Me.m_container) Then Exit Property

                ' Detaches the old container first, so its GraphChanged events stop expiring this
                ' object.
                If (Not m_container Is Nothing) Then
                    RemoveHandler m_container.GraphChanged, AddressOf GraphChanged
                    m_container = Nothing
                End If

                If (value Is Nothing) Then Exit Property
                ' A container without a graph is rejected. Because the old one is already
                ' detached, the mapper is left with no container, and no layout or expire happens.
                If (value.Graph Is Nothing) Then Exit Property

                m_container = value
                If (Not m_container Is Nothing) Then
                    AddHandler m_container.GraphChanged, AddressOf GraphChanged
                End If

                ' Layout runs before PrepareForUse and OnGraphChanged. OnGraphChanged raises
                ' GraphChanged, which expires the solution.
                Me.Attributes.Layout()
                If (Not m_container Is Nothing) Then
                    m_container.PrepareForUse()
                    m_container.OnGraphChanged(False)
                Else
                    GraphChanged(Nothing, False)
                End If
            End Set
        End Property
        Public ReadOnly Property Graph() As IEH_Graph
            Get
                If (m_container Is Nothing) Then Return Nothing
                Return m_container.Graph
            End Get
        End Property
        Private Sub GraphChanged(ByVal sender As EH_GraphContainer, ByVal bIntermediate As Boolean)
            ExpireSolution(True)
        End Sub
        Public Overrides ReadOnly Property Kind(Optional ByVal bForceRecompute As Boolean = False) As EH_ParamKind
            Get
                Return EH_ParamKind.floating
            End Get
        End Property
        Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Number"
            End Get
        End Property
        ''' <summary>
        ''' Remaps values in place after collection. Null items are skipped and each result replaces
        ''' its item. If an exception occurs, items already remapped stay remapped and the error
        ''' becomes a runtime message.
        ''' </summary>
        Protected Overrides Sub OnVolatileDataCollected()
            If (Me.Graph Is Nothing) Then Exit Sub

            Try
                Dim nNaNs As Integer = 0

                For Each branch In m_VolatileData.Branches
                    For i As Integer = 0 To branch.Count - 1
                        If (branch(i) Is Nothing) Then Continue For
                        Dim value As Double = m_container.ValueAt(branch(i).Value)
                        branch(i) = New EH_Number(value)
                        If (Double.IsNaN(value) = True) Then nNaNs += 1
                    Next i
                Next branch

                If (nNaNs > 0) Then
                    ' Example: 1 NaN reads "1 invalid number", while 3 read "3 invalid numbers".
                    Dim [suffix] As String = "s"
                    If (nNaNs = 1) Then [suffix] = String.Empty
                    Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, String.Format("Graph generated {0} invalid number{1}. Graph output contains #NaN values.", nNaNs, [suffix]))
                End If
            Catch ex As Exception
                MyBase.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, String.Format("Graph evaluator generated an error: {0}", ex.Message))
            End Try
        End Sub
        Public Overrides ReadOnly Property Icon_24x24() As Bitmap
            Get
                Return My.Resources.Resources.Default_24x24_GraphMapper
            End Get
        End Property

#End Region

#Region "User Interaction"
        ''' <summary>
        ''' Keeps one XML snapshot per graph type ID. The old entry is removed first, so a failed
        ''' serialization leaves no entry for that type.
        ''' </summary>
        Private Sub RememberGraph(ByVal g As IEH_Graph)
            If (g Is Nothing) Then Exit Sub
            Dim gid As Guid = g.GraphTypeID
            If (m_graph_history.ContainsKey(gid) = True) Then m_graph_history.Remove(gid)

            Dim gAR As GH_Archive = New GH_Archive()
            If (gAR.AppendObject(g, "graph") = False) Then Exit Sub
            Dim strXML As String = gAR.Serialize_Xml()
            If (String.IsNullOrEmpty(strXML) = True) Then Exit Sub

            m_graph_history.Add(gid, strXML)
        End Sub
        ''' <summary>
        ''' Overwrites the fresh graph's settings with the saved snapshot for its type, if one
        ''' exists. If anything fails, the graph keeps its defaults.
        ''' </summary>
        Private Sub RecallGraph(ByVal g As IEH_Graph)
            If (g Is Nothing) Then Exit Sub
            If (m_graph_history.ContainsKey(g.GraphTypeID) = False) Then Exit Sub

            Dim gAR As GH_Archive = New GH_Archive()
            If (gAR.Deserialize_Xml(m_graph_history(g.GraphTypeID)) = False) Then Exit Sub

            gAR.ExtractObject(g, "graph")
        End Sub
        Public Overrides ReadOnly Property IconCapableUI() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            MyBase.Menu_AppendDerivedItems(iMenu)

            ' Locked and Default are disabled while there is no graph. The Locked check mark
            ' mirrors the container's LockGrips.
            Dim bGraphLocked As Boolean = False
            If (Not Container Is Nothing) Then bGraphLocked = Container.LockGrips
            EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Locked", New EventHandler(AddressOf Menu_LockClicked), Nothing, Nothing, (Not Graph Is Nothing), bGraphLocked)
            EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Default", New EventHandler(AddressOf Menu_DefaultClicked), Nothing, Nothing, (Not Graph Is Nothing), False)

            Dim gProxies As List(Of EH_GraphProxy) = EH_InstanceServer.ComponentServer.GraphProxyCache
            Dim menuGraphTypes As ToolStripMenuItem = EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Graph types", Nothing, Nothing, Nothing, True, False)
            ' Each graph-type item carries its proxy GUID as the tag, which
            ' Menu_GraphTypeItemClicked reads back.
            EH_DefinitionObject.Menu_AppendGenericMenuItem(menuGraphTypes.DropDown, "None", New EventHandler(AddressOf Menu_NoGraphItemClicked), My.Resources.Resources.Graph_Blank_16x16, Nothing, True, Graph Is Nothing)
            Dim gidCurr As Guid = Guid.Empty
            If (Not Graph Is Nothing) Then gidCurr = Graph.GraphTypeID
            For Each proxy As EH_GraphProxy In gProxies
                EH_DefinitionObject.Menu_AppendGenericMenuItem(menuGraphTypes.DropDown, proxy.Name, New EventHandler(AddressOf Menu_GraphTypeItemClicked), proxy.Icon, proxy.GUID, True, (gidCurr = proxy.GUID))
            Next proxy
        End Sub
        Private Sub Menu_LockClicked(ByVal sender As Object, ByVal e As EventArgs)
            If (Container Is Nothing) Then Exit Sub
            Container.LockGrips = (Not Container.LockGrips)
            EH_InstanceServer.RegenCanvas()
        End Sub
        Private Sub Menu_DefaultClicked(ByVal sender As Object, ByVal e As EventArgs)
            If (Me.Graph Is Nothing) Then Exit Sub
            ' Emits a fresh graph of the same type and skips both the history and RememberGraph,
            ' so the current settings are discarded.
            Dim g As IEH_Graph = EH_InstanceServer.ComponentServer.EmitGraph(Me.Graph.GraphTypeID)
            If (g Is Nothing) Then Exit Sub
            g.PrepareForUse()
            Container.Graph = g
            Container.OnGraphChanged(False)
        End Sub
        Private Sub Menu_NoGraphItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            If (Me.Graph Is Nothing) Then Exit Sub
            ' Stores the graph before clearing it, so choosing its type again restores the
            ' settings. The container itself stays assigned, holding no graph.
            RememberGraph(Me.Graph)
            Container.Graph = Nothing
            GraphChanged(Nothing, False)
        End Sub
        Private Sub Menu_GraphTypeItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            Dim menu As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            Dim gid As Guid = CType(menu.Tag, Guid)

            Dim g As IEH_Graph = EH_InstanceServer.ComponentServer.EmitGraph(CType(menu.Tag, Guid))
            If (g Is Nothing) Then Exit Sub
            ' Saves the current graph before switching. RecallGraph runs after PrepareForUse, so
            ' the remembered values replace the defaults.
            If (Not Graph Is Nothing) Then RememberGraph(Graph)

            g.PrepareForUse()
            RecallGraph(g)

            Dim gc As EH_GraphContainer = Container
            ' Clearing first makes the later assignment of gc go through the full setter path
            ' (hook, layout, prepare, change event). Assigning the same instance directly would be
            ' a no-op.
            Container = Nothing
            If (gc Is Nothing) Then
                gc = New EH_GraphContainer(g)
            Else
                gc.Graph = g
            End If

            Container = gc
        End Sub
        Public Overrides Property Description() As String
            Get
                If (Graph Is Nothing) Then Return MyBase.Description
                Return MyBase.Description + lf + Graph.Description
            End Get
            Set(ByVal value As String)
                MyBase.Description = value
            End Set
        End Property
        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                Dim cnt As Integer = Me.SourceCount
                Dim vcnt As Integer = Me.VolatileDataCount
                Select Case cnt
                    Case 0
                        Return String.Format("Empty graph mapper object")
                    Case 1
                        Return String.Format("{0} values inherited from 1 source…", vcnt) + lf + Me.VolatileDataDescription
                    Case Else
                        Return String.Format("{0} values inherited from {1} sources…", vcnt, cnt) + lf + Me.VolatileDataDescription
                End Select
            End Get
        End Property
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim H As New EH_HtmlFormatter(Me)

            H.Title = "Graph mapper"
            H.Description = "Graph mapper objects allow you to remap a set of numbers. By default the {x} and {y} domains of a graph function are unit domains (0.0 ~ 1.0), but these can be adjusted via the Graph Editor. Graph mappers can contain a single mapping function which can be picked through the context menu. Graphs typically have grips (little circles) which can be used to modify the variables that define the graph equation. <BR> <BR> " + lf + "By default, a graph mapper objects contains no graph and performs a 1:1 mapping of values."
            H.ContactURI = "contact@vendor.example"

            H.AddRemark("You can activate the Graph Editor by double clicking on a Graph mapper object. The Graph Editor allows you to alter the range and domain of the mapping function as well as some other setting (graph specific).", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
            H.AddRemark("If you lock a graph, you will no longer be able to drag the grips. If you want to change a locked graph, you can either unlock it temporarily or use the Graph Editor, which is never locked.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
            H.AddRemark("When you switch between different graph types, and the new type has already been loaded by the current Graph Mapper object, then the old values will be restored. If you want to revert back to default settings, use the Default command in the menu.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

            Return H.HtmlFormat()
        End Function


        Public Overrides Function RespondToMouseDown(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                If (Not Graph Is Nothing) Then
                    ' The graph gets the first chance at left clicks. The resize border is checked
                    ' only if the graph does not respond.
                    Dim response As EH_ObjectResponse = m_container.RespondToMouseDown(sender, e)
                    Select Case response
                        Case Grasshopper.GUI.Canvas.EH_ObjectResponse.Capture
                            m_GraphInteraction = True
                            sender.Cursor = Cursors.Default
                            Return EH_ObjectResponse.Capture
                        Case Grasshopper.GUI.Canvas.EH_ObjectResponse.HandledButNoCaptureRequired
                            m_GraphInteraction = False
                            sender.Cursor = Cursors.Default
                            Return EH_ObjectResponse.HandledButNoCaptureRequired
                        Case Grasshopper.GUI.Canvas.EH_ObjectResponse.Release
                            m_GraphInteraction = False
                            sender.Cursor = Cursors.Default
                            Return EH_ObjectResponse.Release
                        Case Else
                            'ignore
                    End Select
                End If

                ' Border strips are 6 units wide, and resizing is limited to a minimum size of 50
                ' by 50.
                Dim components As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Me.Attributes.BoundingBox, 6)
                For Each cmpo As EH_BorderComponent In components
                    If (cmpo.Region.Contains(e.CanvasLocation) = True) Then
                        m_Size_Border = New EH_ResizeBorderComponent(cmpo)
                        m_Size_Border.Setup(Me.Attributes, e.CanvasLocation, New Size(50, 50))
                        Return EH_ObjectResponse.Capture
                    End If
                Next cmpo
            End If

            Return EH_ObjectResponse.Ignore
        End Function
        Public Overrides Function RespondToMouseUp(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
            ' An active resize ends here, before the graph sees the mouse-up.
            If (Not m_Size_Border Is Nothing) Then
                m_Size_Border = Nothing
                Return EH_ObjectResponse.Release
            End If
            If (Not Graph Is Nothing) Then
                Dim response As EH_ObjectResponse = m_container.RespondToMouseUp(sender, e)
                Select Case response
                    Case Grasshopper.GUI.Canvas.EH_ObjectResponse.Capture
                        m_GraphInteraction = True
                        sender.Cursor = Cursors.Default
                        Return EH_ObjectResponse.Capture
                    Case Grasshopper.GUI.Canvas.EH_ObjectResponse.HandledButNoCaptureRequired
                        m_GraphInteraction = False
                        sender.Cursor = Cursors.Default
                        Return EH_ObjectResponse.HandledButNoCaptureRequired
                    Case Grasshopper.GUI.Canvas.EH_ObjectResponse.Release
                        m_GraphInteraction = False
                        sender.Regen()
                        Return EH_ObjectResponse.Release
                    Case Else
                        'ignore
                End Select
            End If
            Return Nothing
        End Function
        Public Overrides Function RespondToMouseMove(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
            If (Not Graph Is Nothing) Then
                Dim response As EH_ObjectResponse = m_container.RespondToMouseMove(sender, e)
                Select Case response
                    Case Grasshopper.GUI.Canvas.EH_ObjectResponse.Capture
                        m_GraphInteraction = True
                        Return EH_ObjectResponse.Capture
                    Case Grasshopper.GUI.Canvas.EH_ObjectResponse.HandledButNoCaptureRequired
                        m_GraphInteraction = False
                        Return EH_ObjectResponse.HandledButNoCaptureRequired
                    Case Grasshopper.GUI.Canvas.EH_ObjectResponse.Release
                        m_GraphInteraction = False
                        Return EH_ObjectResponse.Release
                    Case Else
                        sender.Cursor = Cursors.Default
                        ' While a graph drag is active, moves the graph does not respond to are
                        ' ignored instead of falling through to border handling.
                        If (m_GraphInteraction = True) Then Return EH_ObjectResponse.Ignore
                End Select
            End If

            Select Case e.Button
                ' With no button pressed, this only sets the resize cursor. A region with index
                ' None is not claimed.
                Case MouseButtons.None
                    Dim components As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Me.Attributes.BoundingBox, 6)
                    For Each cmpo As EH_BorderComponent In components
                        If (cmpo.Region.Contains(e.CanvasLocation) = True) Then
                            sender.Cursor = cmpo.Size_Cursor
                            If (cmpo.Index = EH_BorderIndex.None) Then Return EH_ObjectResponse.Ignore Else Return EH_ObjectResponse.HandledButNoCaptureRequired
                        End If
                    Next cmpo
                    Return EH_ObjectResponse.Ignore

                Case MouseButtons.Left
                    If (Not m_Size_Border Is Nothing) Then
                        Dim tmpRg As RectangleF = Nothing
                        Dim tmpPv As PointF = Nothing
                        m_Size_Border.Solve(e.CanvasLocation, tmpRg, tmpPv)

                        ' Solve returns the new box and pivot. The layout must be expired and the
                        ' canvas regenerated for the resize to show.
                        Me.Attributes.Pivot = tmpPv
                        Me.Attributes.BoundingBox = tmpRg
                        Me.Attributes.ExpireLayout()

                        sender.Regen()

                        Return EH_ObjectResponse.Ignore
                    End If

            End Select

            Return Nothing
        End Function
        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
            ' The double click is consumed even when there is no graph, but no editor opens.
            If (Me.Graph Is Nothing) Then Return EH_ObjectResponse.HandledButNoCaptureRequired
            Dim gw As EH_GraphEditor = New EH_GraphEditor()

            gw.SetGraph(Me.Container)

            EH_WindowsFormUtil.CenterFormOnCursor(gw, True)

            Dim dr As DialogResult = gw.ShowDialog(EH_InstanceServer.ActiveWindow)

            ' The edited container takes the current lock state, and assigning it through
            ' Container expires the solution. Cancel leaves everything unchanged.
            If (dr = Windows.Forms.DialogResult.OK) Then
                gw.Graph.LockGrips = Container.LockGrips
                Me.Container = gw.Graph
            End If

            ' The dialog is disposed on both OK and Cancel.
            gw.Dispose()

            Return EH_ObjectResponse.HandledButNoCaptureRequired
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{BC984576-7AA6-491f-A91D-E444C33675A7}")
            End Get
        End Property
#End Region

#Region "io logic"
        ''' <summary>
        ''' The "LocalGraph" chunk is written only when a container exists. Read treats a missing
        ''' chunk as no graph. m_graph_history is not written.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            If (MyBase.Write(writer) = False) Then Return False
            If (Not m_container Is Nothing) Then
                Dim iwr As GH_IWriter = writer.CreateChunk("LocalGraph")
                Return m_container.Write(iwr)
            End If
            Return True
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Clearing first means an absent or failed graph read leaves no stale container
            ' behind.
            Container = Nothing
            If (MyBase.Read(reader) = False) Then Return False

            Dim ired As GH_IReader = reader.FindChunk("LocalGraph")
            If (Not ired Is Nothing) Then
                Dim gc As New EH_GraphContainer(Nothing)
                If (gc.Read(ired) = False) Then Return False
                Container = gc
            End If

            Return True
        End Function

        Public Function SaveState() As String Implements IEH_StateAwareObject.SaveState
            ' "null" marks no container, and LoadState compares it case-insensitively.
            If (m_container Is Nothing) Then Return "null"

            Dim iwr As New GH_LooseChunk("graph")
            m_container.Write(iwr)
            Return iwr.Serialize_Xml()
        End Function
        Public Sub LoadState(ByVal state As String) Implements IEH_StateAwareObject.LoadState
            Container = Nothing
            If (state.Equals("null", StringComparison.OrdinalIgnoreCase)) Then
                ExpireSolution(False)
                Exit Sub
            End If

            Dim itr As New GH_LooseChunk("graph")
            ' If deserialization or the read fails, the mapper keeps no container and the solution
            ' is not expired.
            If (itr.Deserialize_Xml(state) = False) Then Exit Sub

            Dim gc As New EH_GraphContainer(Nothing)
            If (gc.Read(itr) = False) Then Exit Sub

            Container = gc

            ExpireSolution(False)
        End Sub
#End Region

#Region "dependent variables"
        Private m_container As EH_GraphContainer
        Private m_Size_Border As EH_ResizeBorderComponent
        ''' <summary>
        ''' Keyed by graph type ID. Lives only for this object's lifetime because neither Write nor
        ''' SaveState stores it.
        ''' </summary>
        Private m_graph_history As New SortedList(Of System.Guid, String)
        Private m_GraphInteraction As Boolean = False
#End Region

    End Class
#End Region

End Namespace
