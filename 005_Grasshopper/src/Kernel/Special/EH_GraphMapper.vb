' A floating number parameter that remaps every collected value through an optional graph held in
' a GH_GraphContainer; with no graph, values pass through unchanged. Assigning Container
' subscribes to its GraphChanged event, which expires the solution, and OnVolatileDataCollected
' then replaces each number with the container's ValueAt result. The context menu switches graph
' types and keeps each type's last settings as XML in m_graph_history, keyed by GraphTypeID.
' Canvas mouse events are forwarded to the container, and a double click opens a modal editor.
' Write/Read and SaveState/LoadState persist only the container.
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
    Public Class EH_GraphMapper
        Inherits GH_Param(Of GH_Number)
        Implements IGH_StateAwareObject

#Region "constructor; destructor"
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Graph Mapper", "Graph", "Represents a numeric mapping function", "Params", "Special"), False)
        End Sub
        Public Overrides Sub CreateAttributes()
            m_Attributes = New EH_GraphMapperAttributes(Me)
        End Sub
#End Region

#Region "properties"
        ''' <summary>
        ''' Assigning the instance already held does nothing; otherwise the old container is always
        ''' detached first. A Nothing value, or a container without a graph, leaves the mapper empty
        ''' and returns before layout or expiry, so callers that clear the graph expire the solution
        ''' themselves.
        ''' </summary>
        Public Property Container() As GH_GraphContainer
            Get
                Return m_container
            End Get
            Set(ByVal value As GH_GraphContainer)
                If (value Is Me.m_container) Then Exit Property

                If (Not m_container Is Nothing) Then
                    RemoveHandler m_container.GraphChanged, AddressOf GraphChanged
                    m_container = Nothing
                End If

                If (value Is Nothing) Then Exit Property
                If (value.Graph Is Nothing) Then Exit Property

                m_container = value
                If (Not m_container Is Nothing) Then
                    AddHandler m_container.GraphChanged, AddressOf GraphChanged
                End If

                Me.Attributes.ExpireLayout()
                Me.Attributes.PerformLayout()
                If (Not m_container Is Nothing) Then
                    ' Preparing the container and raising its GraphChanged event reaches
                    ' GraphChanged below, which expires the solution so outputs are recomputed
                    ' with the new graph.
                    m_container.PrepareForUse()
                    m_container.OnGraphChanged(False)
                Else
                    GraphChanged(Nothing, False)
                End If
            End Set
        End Property
        Public ReadOnly Property Graph() As IGH_Graph
            Get
                If (m_container Is Nothing) Then Return Nothing
                Return m_container.Graph
            End Get
        End Property
        ''' <summary>
        ''' Every graph change, intermediate or final, expires the solution so the mapped values are
        ''' recomputed.
        ''' </summary>
        Private Sub GraphChanged(ByVal sender As GH_GraphContainer, ByVal bIntermediate As Boolean)
            ExpireSolution(True)
        End Sub
        Public Overrides ReadOnly Property Kind() As GH_ParamKind
            Get
                Return GH_ParamKind.floating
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
        ''' Maps values in place after collection. Each non-null item is replaced by a new GH_Number
        ''' holding m_container.ValueAt of its value, and null items stay null. NaN results are
        ''' counted rather than rejected and reported once as an error. Any exception stops the
        ''' loop, leaving items already mapped replaced and the rest untouched, and is reported as
        ''' an error.
        ''' </summary>
        Protected Overrides Sub OnVolatileDataCollected()
            If (Me.Graph Is Nothing) Then Exit Sub

            Try
                Dim nNaNs As Integer = 0

                For Each branch In m_data.Branches
                    For i As Integer = 0 To branch.Count - 1
                        If (branch(i) Is Nothing) Then Continue For
                        Dim value As Double = m_container.ValueAt(branch(i).Value)
                        branch(i) = New GH_Number(value)
                        If (Double.IsNaN(value) = True) Then nNaNs += 1
                    Next i
                Next branch

                ' Plural suffix: a count of 1 gives "1 invalid number", and 3 gives "3 invalid
                ' numbers".
                If (nNaNs > 0) Then
                    Dim [suffix] As String = "s"
                    If (nNaNs = 1) Then [suffix] = String.Empty
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Graph generated {0} invalid number{1}. Graph output contains #NaN values.", nNaNs, [suffix]))
                End If
            Catch ex As Exception
                MyBase.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Graph evaluator generated an error: {0}", ex.Message))
            End Try
        End Sub
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_GraphMapper_24x24
            End Get
        End Property

#End Region

#Region "User Interaction"
        ''' <summary>
        ''' Stores the graph's current settings as archive XML under its type ID. The existing entry
        ''' is removed first because SortedList.Add throws on a duplicate key. If archiving fails or
        ''' yields empty XML, that type is left with no history entry.
        ''' </summary>
        Private Sub RememberGraph(ByVal g As IGH_Graph)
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
        ''' Restores settings previously stored for the graph's type ID into the given instance. A
        ''' type with no entry, or XML that fails to deserialize, leaves the graph as it was.
        ''' </summary>
        Private Sub RecallGraph(ByVal g As IGH_Graph)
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
        ''' <summary>
        ''' Locked and Default are enabled only while a graph exists. Each graph-type item carries
        ''' its proxy GUID as the menu Tag, which Menu_GraphTypeItemClicked reads back. An item is
        ''' checked when it matches the current graph's type, and None is checked when there is no
        ''' graph.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            MyBase.AppendAdditionalMenuItems(iMenu)

            Dim bGraphLocked As Boolean = False
            If (Not Container Is Nothing) Then bGraphLocked = Container.LockGrips
            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Locked", New EventHandler(AddressOf Menu_LockClicked), Nothing, Nothing, (Not Graph Is Nothing), bGraphLocked)
            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Default", New EventHandler(AddressOf Menu_DefaultClicked), Nothing, Nothing, (Not Graph Is Nothing), False)

            Dim gProxies As IList(Of GH_GraphProxy) = Instances.ComponentServer.GraphProxies
            Dim menuGraphTypes As ToolStripMenuItem = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Graph types", Nothing, Nothing, Nothing, True, False)
            GH_DocumentObject.Menu_AppendGenericMenuItem(menuGraphTypes.DropDown, "None", New EventHandler(AddressOf Menu_NoGraphItemClicked), My.Resources.Res_ContextMenu.Graph_Blank_16x16, Nothing, True, Graph Is Nothing)
            Dim gidCurr As Guid = Guid.Empty
            If (Not Graph Is Nothing) Then gidCurr = Graph.GraphTypeID
            For Each proxy As GH_GraphProxy In gProxies
                GH_DocumentObject.Menu_AppendGenericMenuItem(menuGraphTypes.DropDown, proxy.Name, New EventHandler(AddressOf Menu_GraphTypeItemClicked), proxy.Icon, proxy.GUID, True, (gidCurr = proxy.GUID))
            Next proxy
        End Sub
        ''' <summary>
        ''' Toggles grip locking on the container and redraws the canvas; it does nothing without a
        ''' container.
        ''' </summary>
        Private Sub Menu_LockClicked(ByVal sender As Object, ByVal e As EventArgs)
            If (Container Is Nothing) Then Exit Sub
            Container.LockGrips = (Not Container.LockGrips)
            Instances.RedrawCanvas()
        End Sub
        ''' <summary>
        ''' Replaces the current graph with a freshly emitted one of the same type, discarding its
        ''' settings; m_graph_history is left unchanged. Container is non-null here because Graph is
        ''' only non-null when a container exists.
        ''' </summary>
        Private Sub Menu_DefaultClicked(ByVal sender As Object, ByVal e As EventArgs)
            If (Me.Graph Is Nothing) Then Exit Sub
            Dim g As IGH_Graph = Instances.ComponentServer.EmitGraph(Me.Graph.GraphTypeID)
            If (g Is Nothing) Then Exit Sub
            g.PrepareForUse()
            Container.Graph = g
            Container.OnGraphChanged(False)
        End Sub
        ''' <summary>
        ''' Remembers the current settings before clearing, so picking this type again restores
        ''' them. GraphChanged is called directly so the solution expires and values then pass
        ''' through unmapped.
        ''' </summary>
        Private Sub Menu_NoGraphItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            If (Me.Graph Is Nothing) Then Exit Sub
            RememberGraph(Me.Graph)
            Container.Graph = Nothing
            GraphChanged(Nothing, False)
        End Sub
        ''' <summary>
        ''' Emits a new graph of the chosen type and remembers the outgoing graph's settings. It
        ''' then prepares the new graph and recalls any settings stored for its type, in that order,
        ''' so recalled values override the fresh defaults.
        ''' </summary>
        Private Sub Menu_GraphTypeItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            Dim menu As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            Dim gid As Guid = CType(menu.Tag, Guid)

            Dim g As IGH_Graph = Instances.ComponentServer.EmitGraph(CType(menu.Tag, Guid))
            If (g Is Nothing) Then Exit Sub
            If (Not Graph Is Nothing) Then RememberGraph(Graph)

            g.PrepareForUse()
            RecallGraph(g)

            ' The property is set to Nothing before being reassigned, so the setter's
            ' same-instance shortcut does not skip re-subscription, layout and the change
            ' notification when the existing container is reused with the new graph.
            Dim gc As GH_GraphContainer = Container
            Container = Nothing
            If (gc Is Nothing) Then
                gc = New GH_GraphContainer(g)
            Else
                gc.Graph = g
            End If

            Container = gc
        End Sub
        ''' <summary>
        ''' When a graph exists, its own description is appended on a new line.
        ''' </summary>
        Public Overrides Property Description() As String
            Get
                If (Graph Is Nothing) Then Return MyBase.Description
                Return MyBase.Description + vbLf + Graph.Description
            End Get
            Set(ByVal value As String)
                MyBase.Description = value
            End Set
        End Property
        ''' <summary>
        ''' For example, 2 sources and 10 collected values give "10 values inherited from 2
        ''' sources…", followed by the volatile data description.
        ''' </summary>
        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                Dim cnt As Integer = Me.SourceCount
                Dim vcnt As Integer = Me.VolatileDataCount
                Select Case cnt
                    Case 0
                        Return String.Format("Empty graph mapper object")
                    Case 1
                        Return String.Format("{0} values inherited from 1 source…", vcnt) + vbLf + Me.VolatileDataDescription()
                    Case Else
                        Return String.Format("{0} values inherited from {1} sources…", vcnt, cnt) + vbLf + Me.VolatileDataDescription()
                End Select
            End Get
        End Property
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim H As New GH_HtmlFormatter(Me)

            H.Title = "Graph mapper"
            H.Description = "Graph mapper objects allow you to remap a set of numbers. By default the {x} and {y} domains of a graph function are unit domains (0.0 ~ 1.0), but these can be adjusted via the Graph Editor. Graph mappers can contain a single mapping function which can be picked through the context menu. Graphs typically have grips (little circles) which can be used to modify the variables that define the graph equation. <BR> <BR> " + vbLf + "By default, a graph mapper objects contains no graph and performs a 1:1 mapping of values."
            H.ContactURI = "contact@vendor.example"

            H.AddRemark("You can activate the Graph Editor by double clicking on a Graph mapper object. The Graph Editor allows you to alter the range and domain of the mapping function as well as some other setting (graph specific).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            H.AddRemark("If you lock a graph, you will no longer be able to drag the grips. If you want to change a locked graph, you can either unlock it temporarily or use the Graph Editor, which is never locked.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            H.AddRemark("When you switch between different graph types, and the new type has already been loaded by the current Graph Mapper object, then the old values will be restored. If you want to revert back to default settings, use the Default command in the menu.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return H.HtmlFormat()
        End Function


        ''' <summary>
        ''' Called by the attributes first: the graph gets the mouse before the resize borders and
        ''' the canvas. Ignore passes the event on.
        ''' </summary>
        Public Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Only the left button reaches the graph, and the container's response is passed back
            ' unchanged. m_GraphInteraction is set only when the container captures the mouse, so
            ' later moves know a graph drag is in progress.
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                If (Not Graph Is Nothing) Then
                    Dim response As GH_ObjectResponse = m_container.RespondToMouseDown(sender, e)
                    Select Case response
                        Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Capture
                            m_GraphInteraction = True
                            sender.Cursor = Cursors.Default
                            Return GH_ObjectResponse.Capture
                        Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Handled
                            m_GraphInteraction = False
                            sender.Cursor = Cursors.Default
                            Return GH_ObjectResponse.Handled
                        Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Release
                            m_GraphInteraction = False
                            sender.Cursor = Cursors.Default
                            Return GH_ObjectResponse.Release
                        Case Else
                            'ignore
                    End Select
                End If
            End If

            Return GH_ObjectResponse.Ignore
        End Function
        ''' <summary>
        ''' Follows the same mapping as mouse-down, except that a release refreshes the canvas
        ''' instead of resetting the cursor.
        ''' </summary>
        Public Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If (Not Graph Is Nothing) Then
                Dim response As GH_ObjectResponse = m_container.RespondToMouseUp(sender, e)
                Select Case response
                    Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Capture
                        m_GraphInteraction = True
                        sender.Cursor = Cursors.Default
                        Return GH_ObjectResponse.Capture
                    Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Handled
                        m_GraphInteraction = False
                        sender.Cursor = Cursors.Default
                        Return GH_ObjectResponse.Handled
                    Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Release
                        m_GraphInteraction = False
                        sender.Refresh()
                        Return GH_ObjectResponse.Release
                    Case Else
                        'ignore
                End Select
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Forwards moves to the container. When it neither captures, handles nor releases, the
        ''' cursor is reset, and the move is reported as ignored if an earlier capture started a
        ''' graph drag.
        ''' </summary>
        Public Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If (Not Graph Is Nothing) Then
                Dim response As GH_ObjectResponse = m_container.RespondToMouseMove(sender, e)
                Select Case response
                    Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Capture
                        m_GraphInteraction = True
                        Return GH_ObjectResponse.Capture
                    Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Handled
                        m_GraphInteraction = False
                        Return GH_ObjectResponse.Handled
                    Case Grasshopper.GUI.Canvas.GH_ObjectResponse.Release
                        m_GraphInteraction = False
                        Return GH_ObjectResponse.Release
                    Case Else
                        sender.Cursor = Cursors.Default
                        If (m_GraphInteraction = True) Then Return GH_ObjectResponse.Ignore
                End Select
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Opens a modal graph editor on the current container; with no graph, the click is
        ''' consumed without opening it. On OK, the editor's container replaces the current one
        ''' through the Container setter and keeps the current lock state. Cancelling leaves the
        ''' graph unchanged, and the editor is disposed either way.
        ''' </summary>
        Public Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If (Me.Graph Is Nothing) Then Return GH_ObjectResponse.Handled
            Dim gw As GH_GraphEditor = New GH_GraphEditor()

            gw.SetGraph(Me.Container)

            GH_WindowsFormUtil.CenterFormOnCursor(gw, True)

            Dim dr As DialogResult = gw.ShowDialog(Instances.ActiveWindow)

            If (dr = Windows.Forms.DialogResult.OK) Then
                gw.Graph.LockGrips = Container.LockGrips
                Me.Container = gw.Graph
            End If

            gw.Dispose()

            Return GH_ObjectResponse.Handled
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{BC984576-7AA6-491f-A91D-E444C33675A7}")
            End Get
        End Property
#End Region

#Region "io logic"
        ''' <summary>
        ''' The graph is written to a "LocalGraph" chunk only when a container exists; Read treats a
        ''' missing chunk as no graph.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            If (MyBase.Write(writer) = False) Then Return False
            If (Not m_container Is Nothing) Then
                Dim iwr As GH_IWriter = writer.CreateChunk("LocalGraph")
                Return m_container.Write(iwr)
            End If
            Return True
        End Function
        ''' <summary>
        ''' The container is cleared first, so reading data without a "LocalGraph" chunk leaves the
        ''' mapper empty. A container that reads successfully but holds no graph is declined by the
        ''' Container setter.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            Container = Nothing
            If (MyBase.Read(reader) = False) Then Return False

            Dim ired As GH_IReader = reader.FindChunk("LocalGraph")
            If (Not ired Is Nothing) Then
                Dim gc As New GH_GraphContainer(Nothing)
                If (gc.Read(ired) = False) Then Return False
                Container = gc
            End If

            Return True
        End Function

        ''' <summary>
        ''' The literal "null" marks a mapper without a container; LoadState compares it
        ''' case-insensitively.
        ''' </summary>
        Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
            If (m_container Is Nothing) Then Return "null"

            Dim iwr As New GH_LooseChunk("graph")
            m_container.Write(iwr)
            Return iwr.Serialize_Xml()
        End Function
        ''' <summary>
        ''' Clears the container first. A state that fails to deserialize or read returns early,
        ''' leaving the mapper without a graph and without expiring the solution.
        ''' </summary>
        Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
            Container = Nothing
            If (state.Equals("null", StringComparison.OrdinalIgnoreCase)) Then
                ExpireSolution(False)
                Exit Sub
            End If

            Dim itr As New GH_LooseChunk("graph")
            If (itr.Deserialize_Xml(state) = False) Then Exit Sub

            Dim gc As New GH_GraphContainer(Nothing)
            If (gc.Read(itr) = False) Then Exit Sub

            Container = gc

            ExpireSolution(False)
        End Sub
#End Region

#Region "dependent variables"
        ''' <summary>
        ''' Nothing when the mapper holds no graph; each member that uses it checks this or Graph
        ''' first.
        ''' </summary>
        Private m_container As GH_GraphContainer
        ''' <summary>
        ''' Holds one archived XML string per graph type ID, in memory only: neither Write nor
        ''' SaveState stores it.
        ''' </summary>
        Private m_graph_history As New SortedList(Of System.Guid, String)
        ''' <summary>
        ''' True after the container captures the mouse, until a later response handles or releases
        ''' it.
        ''' </summary>
        Private m_GraphInteraction As Boolean = False
#End Region

    End Class
#End Region

End Namespace
