' Provides the shared base for a parameter that holds a tree of T values, keeps its wires and runs
' the collection step of a solution. Wires are stored on both ends: each entry in m_Sources is
' matched by this parameter in that source's Recipients, and the wiring methods update both lists
' together. CollectData checks the solution phase first to catch cycles. By Kind it then runs the
' owner component for an output, or pulls data from the sources (collecting each source first) or
' from CollectVolatileData_Custom, converting foreign items with Cast_Object. The result is then
' flattened, grafted, simplified and reversed as set. Write stores source ids; Read turns them
' into proxy sources, which RelinkProxySources later swaps for the real parameters of a document.
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel
#Region "GH_Param<T> : IGH_Param"
    Partial Public MustInherit Class GH_Param(Of T As Types.IGH_Goo) : Inherits GH_ActiveObject : Implements IGH_Param
#Region "Members"
        'Reference-Types (Specializations)
        Public Event ParamEvent As IGH_Param.ParamEventEventHandler Implements IGH_Param.ParamEvent

        'Reference-Types (Generics)
        Protected m_Sources As New List(Of IGH_Param)
        ''' <summary>
        ''' m_Recipients is the other half of the wiring: AddSource and RemoveSource on other
        ''' parameters add and remove this parameter here, so it mirrors their source lists.
        ''' </summary>
        Protected m_Recipients As New List(Of IGH_Param)

        'Value-Types (Primitives)
        Protected m_optional As Boolean = False
        ''' <summary>
        ''' The flatten switch is shared by FlattenData and DataMapping. CollectData applies it
        ''' before graft, simplify and reverse.
        ''' </summary>
        Protected m_flat As Boolean = False
        ''' <summary>
        ''' Item is the default. Write stores no Access entry for item, and Read resets to item
        ''' before looking for one.
        ''' </summary>
        Protected m_access As GH_ParamAccess = GH_ParamAccess.item

        'Value-Types (Specializations)
        Private m_kind As GH_ParamKind = GH_ParamKind.unknown

        'Value-Types (Generics)
        Protected m_data As New Kernel.Data.GH_Structure(Of T)

        'Static Pseudo-Constant / Type Cache
        Protected static_type As System.Type = GetType(T)
#End Region
#Region "Abstract Methods & Accessors"
        ''' <summary>
        ''' Passing True for IsListParameter switches access from the default item to list; tree
        ''' access has to be set afterwards through Access.
        ''' </summary>
        Protected Sub New(ByVal nTag As IGH_InstanceDescription, _
                          Optional ByVal IsListParameter As Boolean = False)
            MyBase.New(nTag)
            If IsListParameter Then Me.Access = GH_ParamAccess.list
        End Sub
        ''' <summary>
        ''' Creates a parameter from its descriptive strings and its access.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal category As String, ByVal subcategory As String, ByVal access As GH_ParamAccess)
            MyBase.New(New GH_InstanceDescription(name, nickname, description, category, subcategory))
            ' The value goes through the overridable Access property rather than the field, so an
            ' override of Access sees it during construction.
            Me.Access = access
        End Sub

        ''' <summary>
        ''' Every overload raises ParamEvent with this parameter as sender. They differ only in the
        ''' GH_ParamEventArgs they build: empty, given, with a code, or with a code and a tag.
        ''' </summary>
        Public Sub OnParamEvent() Implements IGH_Param.OnParamEvent
            RaiseEvent ParamEvent(Me, New GH_ParamEventArgs)
        End Sub
        Public Sub OnParamEvent(ByVal e As Kernel.GH_ParamEventArgs) Implements IGH_Param.OnParamEvent
            RaiseEvent ParamEvent(Me, e)
        End Sub
        Public Sub OnParamEvent(ByVal sCode As String) Implements IGH_Param.OnParamEvent
            RaiseEvent ParamEvent(Me, New GH_ParamEventArgs(sCode))
        End Sub
        Public Sub OnParamEvent(ByVal sCode As String, ByVal sTag As Object) Implements IGH_Param.OnParamEvent
            RaiseEvent ParamEvent(Me, New GH_ParamEventArgs(sCode, sTag))
        End Sub
        Public Overrides Sub CreateAttributes()
            ' Existing attributes are kept.
            If Not m_Attributes Is Nothing Then ASSERT_Util.ASSERT(New Guid("{774E65B4-3B0D-4820-B3D8-89B29FB46164}"), "Attributes already exist.") : Return
            ' New attributes are floating, so Kind reports floating until other attributes are
            ' set, for example through UpdateAttributes.
            m_Attributes = New GH_FloatingParamAttributes(Me)
        End Sub
#End Region
#Region "Public Sources-Functionality"
        'Sources
        Public ReadOnly Property SourceCount() As Integer Implements IGH_Param.SourceCount
            Get
                Return m_Sources.Count
            End Get
        End Property
        ''' <summary>
        ''' Sources and Recipients hand out the live lists, not copies. Code that edits them
        ''' directly must keep both ends of each wire in step itself, as RelinkProxySources does.
        ''' </summary>
        Public ReadOnly Property Sources() As List(Of IGH_Param) Implements IGH_Param.Sources
            Get
                Return m_Sources
            End Get
        End Property
        Public ReadOnly Property Recipients() As List(Of IGH_Param) Implements IGH_Param.Recipients
            Get
                Return m_Recipients
            End Get
        End Property
        Public Overridable Sub AddSource(ByVal nSource As IGH_Param) Implements IGH_Param.AddSource
            ' Integer.MaxValue is clamped to the current count by the other overload, so the
            ' source is appended.
            AddSource(nSource, Integer.MaxValue)
        End Sub
        Public Overridable Sub AddSource(ByVal nSource As IGH_Param, ByVal AtIndex As Integer) Implements IGH_Param.AddSource
            ' Nothing, this parameter itself and a parameter that is already a source are ignored.
            ' A wire is therefore never doubled or looped onto the same parameter.
            If nSource Is Nothing Then Exit Sub
            If CObj(Me) Is CObj(nSource) Then Exit Sub
            If Me.Sources.Contains(nSource) Then Exit Sub

            ' The index is clamped to 0..SourceCount. With two sources, Integer.MaxValue becomes 2
            ' and the source is appended; -5 becomes 0 and it is inserted first.
            AtIndex = Math.Max(AtIndex, 0)
            AtIndex = Math.Min(AtIndex, Me.SourceCount)

            If AtIndex = Me.SourceCount Then
                Me.Sources.Add(nSource)
            Else
                Me.Sources.Insert(AtIndex, nSource)
            End If
            ' The back link is added only when it is missing, so this parameter is listed once
            ' among the source's recipients.
            If Not (nSource.Recipients.Contains(Me)) Then nSource.Recipients.Add(Me)
            ' The data is expired with False here, as in the other wiring methods. The menu
            ' handlers below expire with True after their own changes.
            ExpireSolution(False)
        End Sub
        Public Sub RemoveSource(ByVal nSource As IGH_Param) Implements IGH_Param.RemoveSource
            ' Both halves of the link are removed. A parameter that is not a source leaves
            ' everything untouched, including the solution.
            If nSource Is Nothing Then Exit Sub
            If Not m_Sources.Contains(nSource) Then Exit Sub
            Me.Sources.Remove(nSource)
            nSource.Recipients.Remove(Me)
            ExpireSolution(False)
        End Sub
        Public Sub RemoveAllSources() Implements IGH_Param.RemoveAllSources
            ' The loop walks m_Sources without changing it, because only the sources' recipient
            ' lists are edited inside it. The list is cleared afterwards, and the solution is
            ' expired even when there were no sources.
            For Each S As IGH_Param In Sources
                S.Recipients.Remove(Me)
            Next
            m_Sources.Clear()
            ExpireSolution(False)
        End Sub
        Public Overridable Sub SeverAllConnections() Implements IGH_Param.SeverAllConnections
            RemoveAllSources()
            ' The recipients are copied first because each P.RemoveSource(Me) removes P from
            ' m_Recipients, which would break a loop over that list itself.
            Dim formerRecipients As New List(Of IGH_Param)
            formerRecipients.AddRange(m_Recipients)
            For Each P As IGH_Param In formerRecipients
                P.RemoveSource(Me)
            Next
        End Sub
        ''' <summary>Cuts this parameter loose from its document: its events and its wires both ways.</summary>
        Public Overrides Sub IsolateObject()
            MyBase.IsolateObject()
            SeverAllConnections()
        End Sub
        Public Overrides Function DependsOn(ByVal PotentialSource As IGH_ActiveObject) As Boolean Implements IGH_ActiveObject.DependsOn
            If Me.SourceCount = 0 Then Return False
            ' Sources are compared by their top-level attributes, so an output counts as its
            ' component. A wire from any output of component C makes this return True for C and
            ' for each parameter of C.
            Dim PotentialAttribute As IGH_Attributes = PotentialSource.Attributes.GetTopLevel
            For Each SourceParam As IGH_Param In m_Sources
                If CObj(SourceParam.Attributes.GetTopLevel) Is CObj(PotentialAttribute) Then Return True
            Next
            Return False
        End Function
        ''' <summary>
        ''' Proxy sources are placeholders that hold only a source id. Read and CreateProxySources
        ''' make them, and they stay in place until RelinkProxySources resolves them.
        ''' </summary>
        Public ReadOnly Property HasProxySources() As Boolean Implements IGH_Param.HasProxySources
            Get
                For Each P As IGH_Param In m_Sources
                    If TypeOf P Is GH_ProxyParameter Then Return True
                Next
                Return False
            End Get
        End Property
        Public ReadOnly Property ProxySourceCount() As Integer Implements IGH_Param.ProxySourceCount
            Get
                Dim result As Integer = 0
                For Each P As IGH_Param In m_Sources
                    If TypeOf P Is GH_ProxyParameter Then result += 1
                Next
                Return result
            End Get
        End Property
        ''' <summary>
        ''' Each proxy is looked up in iDef by its ProxyGuid and replaced in place, keeping the
        ''' source order. A proxy that cannot be found stays and makes the result False, but the
        ''' others are still relinked. The solution is expired only when something changed.
        ''' </summary>
        Public Overridable Function RelinkProxySources(ByVal iDef As GH_Document) As Boolean Implements IGH_Param.RelinkProxySources
            Dim result As Boolean = True
            Dim changed As Boolean = False
            For index As Integer = 0 To Me.SourceCount - 1
                Dim sParam As IGH_Param = m_Sources(index)
                If TypeOf sParam Is GH_ProxyParameter Then
                    Dim sProxyParam As IGH_ProxyParameter = sParam
                    Dim replacement As IGH_Param = iDef.FindParameter(sProxyParam.ProxyGuid)
                    If replacement Is Nothing Then
                        result = False
                    Else
                        Me.Sources(index) = replacement
                        ' The list is written directly rather than through AddSource, so the back
                        ' link has to be added here by hand.
                        If Not replacement.Recipients.Contains(Me) Then replacement.Recipients.Add(Me)
                        changed = True
                    End If
                End If
            Next
            If changed Then ExpireSolution(False)
            Return result
        End Function
        ''' <summary>
        ''' Swaps each real source for a proxy that carries its InstanceGuid, and drops this
        ''' parameter from that source's recipients. Afterwards the wiring exists only as ids, which
        ''' RelinkProxySources can resolve against a document.
        ''' </summary>
        Public Sub CreateProxySources() Implements IGH_Param.CreateProxySources
            For index As Integer = 0 To SourceCount - 1
                Dim param As IGH_Param = Me.Sources(index)
                If Not TypeOf param Is GH_ProxyParameter Then
                    param.Recipients.Remove(Me)
                    Me.Sources(index) = New GH_ProxyParameter(param.InstanceGuid)
                End If
            Next
            ExpireSolution(False)
        End Sub
        Public Sub ClearProxySources() Implements IGH_Param.ClearProxySources
            ' Builds a new list without the proxies and puts it in place of m_Sources. The
            ' remaining sources keep their order.
            Dim newSources As New List(Of IGH_Param)
            For Each s As IGH_Param In m_Sources
                If TypeOf s Is GH_ProxyParameter Then Continue For
                newSources.Add(s)
            Next
            m_Sources = newSources
        End Sub

#End Region
#Region "Access"
        Public Overridable ReadOnly Property Type() As System.Type Implements IGH_Param.Type
            Get
                ' This returns T itself, whatever items are held, whereas TypeName may be taken
                ' from the data.
                Return GetType(T) 'T Is inferred from the template parameter above
            End Get
        End Property
        Public Overridable ReadOnly Property Kind() As GH_ParamKind Implements IGH_Param.Kind
            Get
                ' An input or output kind is cached in m_kind; unknown and floating are not, as a
                ' param made floating is linked to its component when the component registers it.
                If Not m_kind = GH_ParamKind.unknown Then Return m_kind
                ' Without attributes the kind cannot be told, and nothing is cached.
                If m_Attributes Is Nothing Then Return GH_ParamKind.unknown
                ' Floating attributes, and the own top-level attributes of special params (panels,
                ' recorders...), need no owner lookup.
                If TypeOf Me.Attributes Is GH_FloatingParamAttributes OrElse (Not TypeOf Me.Attributes Is GH_LinkedParamAttributes AndAlso Me.Attributes.IsTopLevel) Then Return GH_ParamKind.floating
                ' A linked parameter is classed by asking its owner component whether it is among
                ' the inputs or the outputs. The answer is then cached in m_kind, so later calls
                ' skip the lookup.
                If TypeOf Me.Attributes Is GH_LinkedParamAttributes Then
                    If Me.Attributes.IsTopLevel Then ASSERT_Util.ASSERT(New Guid("{77D9DD8A-B1E4-413f-94E2-E5E4BF30F485}"), "Attributes are both linked and top-level at the same time.") : Return GH_ParamKind.unknown
                    Dim toplevelObject As IGH_Attributes = Me.Attributes.GetTopLevel
                    If Not TypeOf toplevelObject.DocObject Is IGH_Component Then ASSERT_Util.ASSERT(New Guid("{66E2AAF4-9566-4ea6-8F65-C6CFCDCA1052}"), "Parameter has linked attributes but it lacks an owner object.") : Return GH_ParamKind.unknown
                    Dim ownerComponent As IGH_Component = toplevelObject.DocObject
                    If ownerComponent.Params.IsInputParam(Me) Then m_kind = GH_ParamKind.input : Return m_kind
                    If ownerComponent.Params.IsOutputParam(Me) Then m_kind = GH_ParamKind.output : Return m_kind
                    'Linked parameters during the construct might not
                    'belong to the list applied to the component. This
                    'is perfectly okay.
                    If ownerComponent.InConstructor Then Return GH_ParamKind.unknown
                End If
                ' Reached for a linked parameter that its owner lists among neither inputs nor
                ' outputs. Nothing is cached then, so the next call looks again.
                Return GH_ParamKind.unknown
            End Get
        End Property
        Public Property [Optional]() As Boolean Implements IGH_Param.Optional
            Get
                Return m_optional
            End Get
            Set(ByVal value As Boolean)
                m_optional = value
            End Set
        End Property
        ''' <summary>
        ''' FlattenData uses the same field that DataMapping reports as Flatten. Setting it leaves
        ''' the graft flag alone; when both are set, DataMapping reports Flatten.
        ''' </summary>
        Public Property FlattenData() As Boolean
            Get
                Return m_flat
            End Get
            Set(ByVal value As Boolean)
                m_flat = value
            End Set
        End Property
        ''' <summary>
        ''' Only list and tree are written by Write; item access is stored as the absence of an
        ''' Access entry.
        ''' </summary>
        Public Overridable Property Access() As GH_ParamAccess Implements IGH_Param.Access
            Get
                Return m_access
            End Get
            Set(ByVal value As GH_ParamAccess)
                m_access = value
            End Set
        End Property
        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                ' The first line tells where the data came from. With no sources and no data it
                ' reads "Empty X list", where X is TypeName. With no sources and 3 items it is "3
                ' locally defined values…", and with 2 sources and 7 items "7 values inherited
                ' from 2 sources…". The item listing from VolatileDataDescription follows on the
                ' next lines.
                Dim SourceCount As Integer = Me.SourceCount
                Dim VolatileDataCount As Integer = Me.VolatileDataCount
                Select Case SourceCount
                    Case 0
                        Select Case VolatileDataCount
                            Case 0 : Return String.Format("Empty {0} list", Me.TypeName)
                            Case 1 : Return String.Format("{0} locally defined value…", VolatileDataCount) & ASSERT_Util.lf & VolatileDataDescription()
                            Case Else : Return String.Format("{0} locally defined values…", VolatileDataCount) & ASSERT_Util.lf & VolatileDataDescription()
                        End Select
                    Case 1
                        Return String.Format("{0} values inherited from 1 source…", VolatileDataCount) & ASSERT_Util.lf & VolatileDataDescription()
                    Case Else
                        Return String.Format("{0} values inherited from {1} sources…", VolatileDataCount, SourceCount) & ASSERT_Util.lf & VolatileDataDescription()
                End Select
            End Get
        End Property
        Protected Overridable Function VolatileDataDescription() As String
            Dim dataCount As Integer = Me.VolatileDataCount
            If dataCount = 0 Then Return String.Empty
            Dim lines As New List(Of String)
            ' Up to 12 items are listed in full; beyond that, the first 10 are shown, then an
            ' arrow and the last item. With 12 items top is 11 and all 12 print. With 13, top is
            ' 12 and is cut to 9, so items 0 to 9 print, then the arrow, then item 12.
            Dim top As Integer = dataCount - 1
            If top > 11 Then top = 9
            Dim index As Integer = -1
            For Each Data As T In m_data
                ' The index counts items across the whole enumeration of m_data, so the limit
                ' applies to the tree as a whole, not to each branch.
                index += 1
                If index > top Then Exit For
                lines.Add(Me.Format(Data))
            Next
            If dataCount > 12 Then
                lines.Add("    ↓")
                lines.Add(Me.Format(m_data.LastItem()))
            End If
            Return String.Join(ASSERT_Util.lf, lines.ToArray)
        End Function
        Public ReadOnly Property IsDataProvider() As Boolean
            Get
                ' Floating parameters and outputs are the ones that hand data on. Inputs and
                ' parameters of unknown kind report False.
                Select Case Me.Kind()
                    Case GH_ParamKind.floating, GH_ParamKind.output
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property
        Public Overridable ReadOnly Property DataType() As GH_ParamData
            Get
                ' Only whether a source is connected matters here: void with none, remote
                ' otherwise.
                If Me.SourceCount = 0 Then Return GH_ParamData.void
                Return GH_ParamData.remote
            End Get
        End Property
#End Region
#Region "Popup Menu"
        ''' <summary>
        ''' The base menu items of a parameter: wire display, wires and the data-tree options.
        ''' Parameters with a menu of their own replace them.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            ' Outputs are filled by their owner, so wire and data-tree items are not offered
            ' for them.
            Select Case Me.Kind()
                Case GH_ParamKind.output
                    Return
                ' Items are appended in a fixed order, and separators split them into wiring items
                ' and data-tree items. The two connect items add nothing unless a derived class
                ' overrides them.
                Case Else
                    Menu_AppendWireDisplay(iMenu)
                    Menu_AppendDisconnectAll(iMenu)
                    Menu_AppendDisconnectIndividual(iMenu)
                    Menu_AppendConnectSources(iMenu)
                    Menu_AppendConnectRecipients(iMenu)
                    Menu_AppendSeparator(iMenu)
                    Menu_AppendReverseParameter(iMenu)
                    Menu_AppendFlattenParameter(iMenu)
                    Menu_AppendGraftParameter(iMenu)
                    Menu_AppendSimplifyParameter(iMenu)
                    Menu_AppendSeparator(iMenu)
            End Select
        End Sub
        ''' <summary>Appends items that create and connect typical sources; derived parameters add their own.</summary>
        Protected Friend Overridable Sub Menu_AppendConnectSources(ByVal menu As System.Windows.Forms.ToolStripDropDown)
        End Sub
        ''' <summary>Appends items that create and connect typical recipients; derived parameters add their own.</summary>
        Protected Friend Overridable Sub Menu_AppendConnectRecipients(ByVal menu As System.Windows.Forms.ToolStripDropDown)
        End Sub
        Private Sub Menu_StructureClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Shows the topology description of the current data tree in a message box.
            MessageBox.Show(m_data.TopologyDescription(), "GH_Structure<T> Topology", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Sub
        Protected Sub Menu_AppendDisconnectAll(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            ' The item is enabled only when at least one source is connected.
            Menu_AppendGenericMenuItem(iMenu, "Disconnect All", AddressOf Menu_DisconnectAllItemClicked, Nothing, Nothing, Me.SourceCount > 0, False)
        End Sub
        Private Sub Menu_DisconnectAllItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            RemoveAllSources()
            ' The data is expired again with True after the removal, as every menu handler here
            ' does after its change.
            ExpireSolution(True)
        End Sub
        Protected Sub Menu_AppendDisconnectIndividual(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            Const text As String = "Disconnect"
            ' With no sources, a disabled Disconnect item is still added, so the menu keeps its
            ' layout. Otherwise each source gets a subitem named by its attributes' PathName, with
            ' its icon and with the source object itself as the Tag.
            If Me.SourceCount = 0 Then
                Menu_AppendGenericMenuItem(iMenu, text, Nothing, Nothing, Nothing, False, False)
            Else
                Dim ParentItem As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, text, _
                                                                                 Nothing, Nothing, Nothing, True, False)
                For Each P As IGH_Param In m_Sources
                    Menu_AppendGenericMenuItem(ParentItem.DropDown, P.Attributes.PathName, AddressOf Menu_DisconnectItemClicked, P.Icon_24x24, P, True, False)
                Next
            End If
        End Sub
        Private Sub Menu_DisconnectItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The clicked item's Tag is matched by reference against the sources. The handler
            ' leaves right after RemoveSource, so the changed list is not enumerated any further.
            ' A Tag that matches no source does nothing.
            Dim iSender As ToolStripMenuItem = sender
            For Each P As IGH_Param In m_Sources
                If CObj(P) Is CObj(iSender.Tag) Then
                    RemoveSource(P)
                    ExpireSolution(True)
                    Exit Sub
                End If
            Next
        End Sub
        Protected Sub Menu_AppendFlattenParameter(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            ' The item is checked while flattening is on, and a click toggles FlattenData.
            Menu_AppendGenericMenuItem(iMenu, "Flatten", AddressOf Menu_FlatParamItemClicked, My.Resources.FlattenParameter, Nothing, True, Me.FlattenData)
        End Sub
        Private Sub Menu_FlatParamItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            FlattenData = Not FlattenData
            ExpireSolution(True)
        End Sub
        ''' <summary>
        ''' Appends a submenu that sets how incoming wires are drawn.
        ''' </summary>
        Protected Sub Menu_AppendWireDisplay(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            ' The submenu is disabled when no wires come in. Each choice is checked when it
            ' matches m_wireDisplay.
            Dim parent As ToolStripMenuItem = Menu_AppendItem(menu, "Wire Display", Nothing, SourceCount > 0)
            Menu_AppendItem(parent.DropDown, "Default", Sub(s, e) SetWireDisplay(GH_ParamWireDisplay.default), True, m_wireDisplay = GH_ParamWireDisplay.default)
            Menu_AppendItem(parent.DropDown, "Faint", Sub(s, e) SetWireDisplay(GH_ParamWireDisplay.faint), True, m_wireDisplay = GH_ParamWireDisplay.faint)
            Menu_AppendItem(parent.DropDown, "Hidden", Sub(s, e) SetWireDisplay(GH_ParamWireDisplay.hidden), True, m_wireDisplay = GH_ParamWireDisplay.hidden)
        End Sub
        Private Sub SetWireDisplay(ByVal display As GH_ParamWireDisplay)
            ' The undo record is made before the new display is set, and the canvas is then
            ' redrawn, since only the drawing changes.
            RecordUndoEvent("Wire Display")
            WireDisplay = display
            Instances.RedrawCanvas()
        End Sub
        ''' <summary>
        ''' Appends the items that connect new sources.
        ''' </summary>
        Protected Sub Menu_AppendConnectWires(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            ' This delegates to the overridable Menu_AppendConnectSources, which adds nothing in
            ' this class.
            Menu_AppendConnectSources(menu)
        End Sub
        ''' <summary>
        ''' Appends the items that remove all sources or one of them.
        ''' </summary>
        Protected Sub Menu_AppendDisconnectWires(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            Menu_AppendDisconnectAll(menu)
            Menu_AppendDisconnectIndividual(menu)
        End Sub
        Protected Sub Menu_AppendReverseParameter(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            Menu_AppendItem(menu, "Reverse", Sub(s, e)
                                                 ' Like graft and simplify below, the toggle records
                                                 ' an undo event first, changes the flag and expires
                                                 ' with True, because the flag changes the collected
                                                 ' data.
                                                 RecordUndoEvent("Reverse")
                                                 Reverse = Not Reverse
                                                 ExpireSolution(True)
                                             End Sub, True, Reverse)
        End Sub
        Protected Sub Menu_AppendGraftParameter(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            Menu_AppendItem(menu, "Graft", Sub(s, e)
                                               RecordUndoEvent("Graft")
                                               ' The DataMapping setter writes both flags, so
                                               ' turning graft on also switches flattening off.
                                               ' Turning it off gives None, which leaves both flags
                                               ' clear.
                                               DataMapping = If(DataMapping = GH_DataMapping.Graft, GH_DataMapping.None, GH_DataMapping.Graft)
                                               ExpireSolution(True)
                                           End Sub, True, DataMapping = GH_DataMapping.Graft)
        End Sub
        Protected Sub Menu_AppendSimplifyParameter(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            Menu_AppendItem(menu, "Simplify", Sub(s, e)
                                                  RecordUndoEvent("Simplify")
                                                  ' The checked state shows the current Simplify
                                                  ' value, and a click flips it.
                                                  Simplify = Not Simplify
                                                  ExpireSolution(True)
                                              End Sub, True, Simplify)
        End Sub

        ''' <summary>
        ''' Expires the component that owns this parameter (nothing for floating parameters).
        ''' </summary>
        Protected Sub ExpireOwner()
            If Attributes Is Nothing Then Return
            Dim owner As IGH_ActiveObject = TryCast(Attributes.GetTopLevel.DocObject, IGH_ActiveObject)
            ' For a floating parameter the top-level object is the parameter itself, and the IsNot
            ' Me test skips it. Only a different owner object is expired, with False.
            If owner IsNot Nothing AndAlso owner IsNot Me Then owner.ExpireSolution(False)
        End Sub

        ''' <summary>
        ''' Puts a new parameter in the document, left of this one, and makes it the last source.
        ''' Returns False when this parameter is in no document.
        ''' </summary>
        Protected Function ConnectNewObject(ByVal source As IGH_Param) As Boolean
            Dim doc As GH_Document = OnPingDocument()
            ' A document, a source and attributes of its own are all required. The source gets
            ' fresh attributes, placed 120 to the left of this parameter's bounds, and is laid out
            ' so that its real size is known.
            If doc Is Nothing OrElse source Is Nothing OrElse Attributes Is Nothing Then Return False
            source.CreateAttributes()
            source.Attributes.Pivot = New PointF(Attributes.Bounds.Left - 120, Attributes.Pivot.Y)
            source.Attributes.ExpireLayout()
            ' Sliders and lists lay out from their pivot rightwards: the laid-out object is moved
            ' so that its right edge ends 95 left of this parameter, its middle level with it.
            source.Attributes.PerformLayout()
            Dim box As RectangleF = source.Attributes.Bounds
            ' Example: take this parameter's Left at 500 and its pivot Y at 200, with a laid-out
            ' box from x 380 to 480 and y 190 to 210. The shift is 500 - 95 - 480 = -75 across and
            ' 200 - (190 + 10) = 0 down, which brings the box's right edge to 405 if the box moves
            ' with the pivot.
            source.Attributes.Pivot += New SizeF(Attributes.Bounds.Left - 95 - box.Right, Attributes.Pivot.Y - (box.Top + 0.5F * box.Height))
            source.Attributes.ExpireLayout()
            ' The source is wired only after it is in the document, so the new wire points to an
            ' object the document holds.
            doc.AddObject(source, False)
            AddSource(source)
            Return True
        End Function
        ''' <summary>
        ''' Menu handler: creates the object whose id is the clicked item's Tag, places it to the right
        ''' of this parameter and feeds it from this parameter (its first input, or itself when it is a parameter).
        ''' </summary>
        Protected Sub Menu_ConnectOutputClicked(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As ToolStripItem = TryCast(sender, ToolStripItem)
            ' The handler ends without changing the document in any of these cases: the Tag is not
            ' a Guid, there is no document or attributes, the component server emits nothing for
            ' the id, or a component has no inputs.
            If item Is Nothing OrElse Not TypeOf item.Tag Is Guid Then Return
            Dim doc As GH_Document = OnPingDocument()
            If doc Is Nothing OrElse Attributes Is Nothing Then Return
            Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(DirectCast(item.Tag, Guid))
            If obj Is Nothing Then Return
            Dim recipient As IGH_Param = TryCast(obj, IGH_Param)
            If recipient Is Nothing AndAlso TypeOf obj Is IGH_Component Then
                Dim inputs = DirectCast(obj, IGH_Component).Params.Input
                If inputs.Count > 0 Then recipient = inputs(0)
            End If
            If recipient Is Nothing Then Return
            obj.CreateAttributes()
            ' The new object is placed 120 to the right of this parameter's bounds, level with its
            ' pivot. Unlike ConnectNewObject, it is not laid out and shifted afterwards.
            obj.Attributes.Pivot = New PointF(Attributes.Bounds.Right + 120, Attributes.Pivot.Y)
            obj.Attributes.ExpireLayout()
            doc.AddObject(obj, False)
            ' The wire is made from the recipient's side, so its AddSource also enters the
            ' recipient in this parameter's recipients. The new object is then expired with True.
            recipient.AddSource(Me)
            obj.ExpireSolution(True)
        End Sub
#End Region
#Region "Public Data-Functionality"
#Region "Geometric Baking"
        Public Overrides Sub BakeGeometry(ByVal iDoc As Rhino.RhinoDoc, ByVal obj_att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid))
            ' Null items and items that are not IGH_BakeAwareData are skipped. The id of each
            ' baked object is added to obj_ids.
            If m_data Is Nothing Then Exit Sub
            If m_data.IsEmpty Then Exit Sub
            ' Missing attributes are replaced by the defaults from GH_ActiveObject.
            If obj_att Is Nothing Then obj_att = GH_ActiveObject.BakeGeometryDefaultAttributes()
            Dim bakedId As Guid
            For Each B As List(Of T) In m_data.Branches
                For Each Item As T In B
                    If Item Is Nothing Then
                    ElseIf TypeOf Item Is IGH_BakeAwareData Then
                        Dim BakeAwareItem As IGH_BakeAwareData = Item
                        ' An id is recorded only when the item reports a successful bake and a
                        ' list was given.
                        If BakeAwareItem.BakeGeometry(iDoc, obj_att, bakedId) AndAlso obj_ids IsNot Nothing Then obj_ids.Add(bakedId)
                    End If
                Next
            Next
        End Sub
#End Region
#Region "MX-Interface"
#Region "Sample Values"
        Public Overloads Function AddVolatileData(ByVal path As Kernel.Data.GH_Path, ByVal index As Integer, ByVal iData As Object) As Boolean Implements IGH_Param.AddVolatileData
            ' A Nothing value is inserted as a null item. A non-null value that Cast_Object cannot
            ' turn into T is reported, nothing is inserted, and the result is False.
            Dim volaType As T = Nothing
            If Not iData Is Nothing Then
                volaType = Me.Cast_Object(iData)
                If volaType Is Nothing Then
                    ASSERT_Util.ASSERT(New Guid("{678DDACC-CC6A-4953-909A-4E6DDD5F16A9}"), "The supplied data could not be converted:" & ASSERT_Util.lf & _
                        String.Format("Parameter type: {0}", GetType(T).Name) & ASSERT_Util.lf & _
                        String.Format("Supplied type: {0}", iData.GetType().Name))
                    Return False
                End If
            End If
            Return AddVolatileData(path, index, volaType)
        End Function
        Public Overloads Function AddVolatileData(ByVal path As Kernel.Data.GH_Path, ByVal index As Integer, ByVal iData As T) As Boolean
            ' The item is handed to m_data.Insert with its path and index. This overload returns
            ' True unless Insert throws.
            m_data.Insert(iData, path, index)
            Return True
        End Function
        Public Overloads Function AddVolatileDataList(ByVal path As Kernel.Data.GH_Path, ByVal iData As System.Collections.IEnumerable) As Boolean Implements IGH_Param.AddVolatileDataList
            ' A List(Of T) is passed on as it is. Any other enumerable is converted item by item,
            ' and an item that cannot be converted is reported and stored as a null, so positions
            ' match the input. Nothing gives an empty list, which adds no items.
            Dim volaList As List(Of T) = Nothing
            Dim volaType As T = Nothing
            If iData Is Nothing Then
                volaList = New List(Of T)
            ElseIf TypeOf iData Is List(Of T) Then
                volaList = iData
            Else
                volaList = New List(Of T)
                For Each Item As Object In iData
                    volaType = Nothing
                    If Item Is Nothing Then
                        volaList.Add(Nothing)
                    Else
                        volaType = Me.Cast_Object(Item)
                        If volaType Is Nothing Then
                            ASSERT_Util.ASSERT(New Guid("{8AFAFF0E-E4ED-40cf-A2E3-758C078C8D2C}"), "One of the supplied items could not be converted:" & ASSERT_Util.lf & _
                                String.Format("Parameter type: {0}", GetType(T).Name) & ASSERT_Util.lf & _
                                String.Format("Supplied type: {0}", Item.GetType().Name))
                            volaList.Add(Nothing)
                        Else
                            volaList.Add(volaType)
                        End If
                    End If
                Next
            End If
            Return AddVolatileDataList(path, volaList)
        End Function
        Public Overloads Function AddVolatileDataList(ByVal path As Kernel.Data.GH_Path, ByVal iData As List(Of T)) As Boolean
            ' AppendRange adds the items after those already in the branch at path.
            m_data.AppendRange(iData, path)
            Return True
        End Function
        Public ReadOnly Property VolatileDataCount() As Integer Implements IGH_Param.VolatileDataCount
            Get
                Return Me.m_data.DataCount
            End Get
        End Property
        Public ReadOnly Property VolatileData() As Kernel.Data.IGH_Structure Implements IGH_Param.VolatileData
            Get
                Return m_data
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing when T is abstract (an interface or base type, such as a value list's) or has
        ''' no default constructor. The latter the Catch block reports before its default return.
        ''' </summary>
        Protected Overridable Function InstantiateT() As T
            ' An abstract T is refused before Activator is tried, so no exception is raised or
            ' reported for it.
            If GetType(T).IsAbstract Then Return Nothing
            Try
                Dim dump As Object = Activator.CreateInstance(GetType(T))
                If dump Is Nothing Then
                    ASSERT_Util.ASSERT(New Guid("{A8002794-FE65-4853-8406-441D586E8A13}"), "InstantiateT could not instantiate an instance of the template <T>.")
                    Return Nothing
                Else
                    Return DirectCast(dump, T)
                End If
            Catch E As Exception
                ASSERT_Util.ASSERT(New Guid("{EBD8CEF2-61E2-4fef-A5C8-46B9866701DE}"), "InstantiateT() cannot be called if T is an abstract type or if T has no default constructor. " & ASSERT_Util.lf & E.Message)
            End Try
        End Function
#End Region
#End Region
#End Region
#Region "Casting and effects"
        ''' <summary>
        ''' Conversion a parameter prefers over the generic one; Nothing means no preference.
        ''' </summary>
        Protected Overridable Function PreferredCast(ByVal data As Object) As T
            ' Returning Nothing here makes Cast_Object go on to the generic conversions.
            Return Nothing
        End Function
        ''' <summary>
        ''' Converts any data into T: the preferred cast first, then a direct match, then the
        ''' CastFrom of a fresh instance of T. Returns Nothing when no conversion succeeds.
        ''' </summary>
        Protected Overridable Function Cast_Object(ByVal data As Object) As T
            If data Is Nothing Then Return Nothing
            Dim rc As T = PreferredCast(data)
            If rc IsNot Nothing Then Return rc
            If TypeOf data Is T Then Return DirectCast(data, T)
            ' An item of another goo type is first asked to convert itself. A fresh T tries
            ' CastFrom only when that fails or gives Nothing, so when T is abstract and the goo
            ' cannot convert itself, the result is Nothing.
            If TypeOf data Is IGH_Goo Then
                Dim target As T = Nothing
                If DirectCast(data, IGH_Goo).CastTo(Of T)(target) AndAlso target IsNot Nothing Then Return target
            End If
            rc = InstantiateT()
            If rc Is Nothing Then Return Nothing
            If rc.CastFrom(data) Then Return rc
            Return Nothing
        End Function
        ''' <summary>Tags that show the state of this parameter on the canvas.</summary>
        Public Overridable ReadOnly Property StateTags() As GH_StateTagList Implements IGH_Param.StateTags
            Get
                ' A new, empty list is made on each call; derived parameters may override it.
                Return New GH_StateTagList()
            End Get
        End Property
        ''' <summary>Removes all data modifiers (flattening) from this parameter.</summary>
        Public Overridable Sub RemoveEffects()
            ' Only the flatten flag is cleared here; graft, simplify and reverse keep their
            ' values.
            m_flat = False
        End Sub
        ''' <summary>Called once the volatile data has been collected.</summary>
        Public Overridable Sub PostProcessData()
        End Sub
#End Region
#Region "General Data-Content Accessors"
        Public Overridable ReadOnly Property TypeName() As String Implements IGH_Param.TypeName
            Get
                ' The first non-null item names the type. With no data, or only nulls, a fresh
                ' default instance of T gives the name; a parameter that makes none names T by its
                ' TypeName attribute, else by its class name.
                For Each Data As T In m_data
                    If Not Data Is Nothing Then Return Data.TypeName
                Next
                Dim proxy As T = Me.InstantiateT()
                ' When InstantiateT gives Nothing, a TypeName attribute on T supplies the name;
                ' without one, the class name of T is used.
                If proxy Is Nothing Then Return If(Reflection.CustomAttributeExtensions.GetCustomAttribute(Of TypeNameAttribute)(GetType(T))?.TypeName, GetType(T).Name)
                Return proxy.TypeName
            End Get
        End Property
#End Region
#Region "Data mapping, wire display and preview"
        ''' <summary>
        ''' These flags are read by ApplyDataMapping after each collection. m_graft is set through
        ''' DataMapping, and it is cleared there whenever Flatten or None is chosen.
        ''' </summary>
        Protected m_graft As Boolean = False
        Protected m_reverse As Boolean = False
        Protected m_simplify As Boolean = False
        ''' <summary>
        ''' This affects only how incoming wires are drawn, not the data. Write stores it only when
        ''' it is not the default.
        ''' </summary>
        Protected m_wireDisplay As GH_ParamWireDisplay = GH_ParamWireDisplay.default

        ''' <summary>
        ''' Gets or sets how collected data is restructured: flattened into one list, or grafted
        ''' so every item gets a branch of its own. Flatten is the same switch as FlattenData.
        ''' </summary>
        Public Property DataMapping() As GH_DataMapping Implements IGH_Param.DataMapping
            Get
                ' Flatten is checked first, so a parameter whose FlattenData and graft flag are
                ' both set reports Flatten.
                If m_flat Then Return GH_DataMapping.Flatten
                If m_graft Then Return GH_DataMapping.Graft
                Return GH_DataMapping.None
            End Get
            Set(ByVal value As GH_DataMapping)
                ' Each value writes both flags: Flatten sets flat and clears graft, Graft does the
                ' reverse, and None clears both.
                m_flat = (value = GH_DataMapping.Flatten)
                m_graft = (value = GH_DataMapping.Graft)
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets whether the items of every collected list are put in reverse order.
        ''' </summary>
        Public Property Reverse() As Boolean Implements IGH_Param.Reverse
            Get
                Return m_reverse
            End Get
            Set(ByVal value As Boolean)
                m_reverse = value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets whether the paths of collected data lose the parts all branches share.
        ''' </summary>
        Public Property Simplify() As Boolean Implements IGH_Param.Simplify
            Get
                Return m_simplify
            End Get
            Set(ByVal value As Boolean)
                m_simplify = value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets how the wires coming into this parameter are drawn.
        ''' </summary>
        Public Property WireDisplay() As GH_ParamWireDisplay Implements IGH_Param.WireDisplay
            Get
                Return m_wireDisplay
            End Get
            Set(ByVal value As GH_ParamWireDisplay)
                m_wireDisplay = value
            End Set
        End Property

        ''' <summary>
        ''' Applies graft, simplify and reverse to freshly collected data, in that order, after
        ''' the flattening done by CollectData.
        ''' </summary>
        Private Sub ApplyDataMapping()
            ' Each step replaces m_data with a shallow duplicate before changing it, so the
            ' structure held before is not altered in place. The order matters: with graft and
            ' simplify both on, simplification runs on the grafted paths.
            If m_graft Then m_data = m_data.ShallowDuplicate() : m_data.Graft(Kernel.Data.GH_GraftMode.GraftAll)
            If m_simplify Then m_data = m_data.ShallowDuplicate() : m_data.Simplify(Kernel.Data.GH_SimplificationMode.CollapseAllOverlaps)
            If m_reverse Then m_data = m_data.ShallowDuplicate() : m_data.Reverse()
        End Sub

        ''' <summary>
        ''' Replaces a source by another in the same place; nothing happens when the old one is
        ''' not a source.
        ''' </summary>
        Public Sub ReplaceSource(ByVal oldSource As IGH_Param, ByVal newSource As IGH_Param) Implements IGH_Param.ReplaceSource
            ' RemoveSource shifts later sources down by one, so adding at the old index puts the
            ' new source where the old one was. Replacing B in A, B, C with D gives A, D, C. If
            ' newSource is already a source, AddSource ignores it and only the removal happens.
            Dim index As Integer = m_Sources.IndexOf(oldSource)
            If index < 0 Then Return
            RemoveSource(oldSource)
            AddSource(newSource, index)
        End Sub
        Public Sub ReplaceSource(ByVal oldSourceId As Guid, ByVal newSource As IGH_Param) Implements IGH_Param.ReplaceSource
            ' The first source with that InstanceGuid is taken; when there is no match, nothing
            ' happens.
            Dim oldSource As IGH_Param = m_Sources.Find(Function(p) p.InstanceGuid = oldSourceId)
            If oldSource IsNot Nothing Then ReplaceSource(oldSource, newSource)
        End Sub

        ''' <summary>
        ''' Adds every item of a tree to the volatile data, under the same paths.
        ''' </summary>
        Public Function AddVolatileDataTree(ByVal tree As Kernel.Data.IGH_Structure) As Boolean Implements IGH_Param.AddVolatileDataTree
            ' Nothing gives False. Each branch goes through the converting AddVolatileDataList
            ' overload under its own path, and the result is False if any branch reports failure.
            If tree Is Nothing Then Return False
            Dim success As Boolean = True
            For p As Integer = 0 To tree.PathCount - 1
                If Not AddVolatileDataList(tree.Paths(p), tree.Branch(p)) Then success = False
            Next
            Return success
        End Function

        ''' <summary>
        ''' Sets new attributes for this parameter.
        ''' </summary>
        Public Sub UpdateAttributes(ByVal attributes As IGH_Attributes) Implements IGH_Param.UpdateAttributes
            Me.Attributes = attributes
        End Sub

        ''' <summary>
        ''' Loads the referenced data (geometry from the host document) of all volatile items.
        ''' </summary>
        Protected Sub LoadVolatileReferencedData()
            For Each item As IGH_Goo In m_data.AllData(True)
                ' The null-conditional call passes over items that are not IGH_ReferencedData.
                TryCast(item, IGH_ReferencedData)?.LoadReferencedData()
            Next
        End Sub

        ''' <summary>
        ''' Appends the menu of this parameter to the menu of its component.
        ''' </summary>
        Public Overridable Sub AppendToInstanceMenu(ByVal menu As System.Windows.Forms.ToolStripDropDown) Implements IGH_Param.AppendToInstanceMenu
            AppendMenuItems(menu)
        End Sub

        ''' <summary>
        ''' The union of the clipping boxes of all previewable data.
        ''' </summary>
        Protected Function Preview_ComputeClippingBox() As Rhino.Geometry.BoundingBox
            ' The box starts empty, so items without a preview leave it unchanged; with no
            ' previewable items, the result is BoundingBox.Empty.
            Dim box As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
            For Each item As IGH_Goo In m_data.AllData(True)
                Dim data As IGH_PreviewData = TryCast(item, IGH_PreviewData)
                If data IsNot Nothing Then box.Union(data.ClippingBox)
            Next
            Return box
        End Function
        ''' <summary>
        ''' Draws the wires of all previewable data, in the selected colour when selected.
        ''' </summary>
        Protected Sub Preview_DrawWires(ByVal args As IGH_PreviewArgs)
            ' The selected flag comes from the attributes and is False when there are none. One
            ' args object is shared by all items, as it is for the meshes below.
            Dim wireArgs As New GH_PreviewWireArgs(args, Attributes IsNot Nothing AndAlso Attributes.Selected, True)
            For Each item As IGH_Goo In m_data.AllData(True)
                Dim data As IGH_PreviewData = TryCast(item, IGH_PreviewData)
                If data IsNot Nothing Then data.DrawViewportWires(wireArgs)
            Next
        End Sub
        ''' <summary>
        ''' Draws the shaded meshes of all previewable data.
        ''' </summary>
        Protected Sub Preview_DrawMeshes(ByVal args As IGH_PreviewArgs)
            Dim meshArgs As New GH_PreviewMeshArgs(args, Attributes IsNot Nothing AndAlso Attributes.Selected, True)
            For Each item As IGH_Goo In m_data.AllData(True)
                Dim data As IGH_PreviewData = TryCast(item, IGH_PreviewData)
                If data IsNot Nothing Then data.DrawViewportMeshes(meshArgs)
            Next
        End Sub
#End Region
#Region "Pick On & Survival"
        Public NotOverridable Overrides Sub CollectData()
            ' The phase guards the walk. A parameter still Collecting has been reached again
            ' through its own sources, which is reported as a cycle. Only Failed or Blank
            ' parameters collect; any other phase means the work for this solution is already
            ' done.
            Select Case Me.Phase
                Case GH_SolutionPhase.Collecting : MyBase.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Cyclical data stream detected, parameter {0} is recursive.", NickName)) : Exit Sub
                Case GH_SolutionPhase.Failed, GH_SolutionPhase.Blank 'Do nothing
                Case Else : Exit Sub
            End Select
            ' Data that is already present is kept as it is: the parameter is marked Collected,
            ' and no flattening or mapping is applied to it.
            If Not Me.VolatileData.IsEmpty Then Phase = GH_SolutionPhase.Collected : Exit Sub
            ' The phase is set before any source is asked, so a wire loop that leads back here
            ' meets the Collecting phase.
            Phase = GH_SolutionPhase.Collecting
            Dim paramKind As GH_ParamKind = Me.Kind()
            Select Case paramKind
                Case GH_ParamKind.output
                    ' An output is filled by its owner component, so collecting it means running
                    ' the owner's collect and compute steps, and the output takes the phase that run
                    ' ends in, so a later recipient finds a cycle here only while the owner is still
                    ' collecting. A disabled owner computes nothing: the output is done, empty.
                    Dim docObj As IGH_DocumentObject = MyBase.m_Attributes.GetTopLevel.DocObject
                    If TypeOf docObj Is IGH_ActiveObject Then
                        Dim aO As IGH_ActiveObject = docObj
                        If aO.Locked Then
                            Phase = GH_SolutionPhase.Computed
                        Else
                            aO.CollectData()
                            aO.ComputeData()
                            Phase = aO.Phase
                        End If
                    Else
                        ASSERT_Util.ASSERT(New Guid("{19EB3179-D525-4e49-B803-A43CAC3338EE}"), "Unhandled GH_ActiveObject found at attribute toplevel.")
                    End If
                Case GH_ParamKind.floating, GH_ParamKind.input
                    ' A disabled parameter hands on nothing, as the output of a disabled component.
                    If Locked Then Phase = GH_SolutionPhase.Computed : Exit Sub
                    ' With sources, the data comes from them. Without sources, a derived class
                    ' supplies it through CollectVolatileData_Custom, which adds nothing here.
                    ' OnVolatileDataCollected and PostProcessData then run in that order on the
                    ' raw data.
                    If Sources.Count > 0 Then Me.CollectVolatileData_FromSources() Else CollectVolatileData_Custom()
                    OnVolatileDataCollected()
                    PostProcessData()
                    Phase = GH_SolutionPhase.Computed
                Case GH_ParamKind.unknown
                    ' A parameter whose kind cannot be told fails at once, before the empty-data
                    ' check and without any mapping.
                    Me.Phase = GH_SolutionPhase.Failed
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Paramereter failed to collect data")
                    Exit Sub
            End Select
            ' An empty result fails unless the parameter is optional. An empty output returns with
            ' the phase its owner's run left, without a warning and without mapping. An empty
            ' optional parameter goes on to the mapping step and ends Computed.
            If VolatileData.IsEmpty AndAlso Not [Optional] Then
                Select Case paramKind
                    Case GH_ParamKind.input : AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Input parameter {0} failed to collect data", NickName))
                    Case GH_ParamKind.output : Exit Sub
                    Case GH_ParamKind.floating : AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Floating parameter {0} failed to collect data", NickName))
                    Case GH_ParamKind.unknown : ASSERT_Util.ASSERT(New Guid("{13655338-70CC-41e1-90B8-21EB41ACD666}"), String.Format("Unknown parameter kind encountered: {0}", paramKind)) : AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Parameter {0} of unknown type failed to collect data", NickName))
                End Select
                Phase = GH_SolutionPhase.Failed
            Else
                ' Flattening is applied to the structure returned by ShallowDuplicate, and
                ' m_data is replaced by it, so the structure held until now is not
                ' flattened in place. It runs only after a non-empty (or optional) collection, so
                ' data from sources and from CollectVolatileData_Custom are flattened alike.
                If FlattenData Then m_data = m_data.ShallowDuplicate() : m_data.Flatten()
                ApplyDataMapping()
                Phase = GH_SolutionPhase.Computed
            End If
        End Sub
        Public NotOverridable Overrides Sub ComputeData()
            ' A parameter has nothing to compute, because its data is ready once CollectData has
            ' run, so this only sets the phase.
            Phase = GH_SolutionPhase.Computed
        End Sub
        Protected Overrides Sub ExpireDownStreamObjects()
            ' Recipients are expired with False. An input also expires its owning component, since
            ' that component reads this input. Outputs and floating parameters expire only their
            ' recipients.
            For Each rec As IGH_Param In Recipients
                rec.ExpireSolution(False)
            Next
            If Not Me.Attributes Is Nothing Then
                Select Case Kind()
                    Case GH_ParamKind.input
                        Dim ownerObject As IGH_DocumentObject = Me.Attributes.GetTopLevel.DocObject
                        If TypeOf ownerObject Is IGH_ActiveObject Then DirectCast(ownerObject, IGH_ActiveObject).ExpireSolution(False)
                End Select
            End If
        End Sub
        Public Overrides Sub ClearData()
            ' This parameter's tree is emptied before the base class clears the rest.
            m_data.Clear()
            MyBase.ClearData()
        End Sub
#Region "Collect & Compute: Protected Overridables"
        Protected Overridable Sub CollectVolatileData_FromSources()
            ' The current data is cleared, then the sources are visited in wire order. Each source
            ' is collected first, so the whole upstream chain is solved recursively before its
            ' data is read.
            VolatileData.Clear()
            If Me.SourceCount = 0 Then Exit Sub

            For Each P As IGH_Param In m_Sources
                P.CollectData()

                ' Sources that did not end Collected or Computed, failed ones for instance, add
                ' nothing.
                If Not (P.Phase = GH_SolutionPhase.Collected OrElse P.Phase = GH_SolutionPhase.Computed) Then Continue For
                ' Only an exact runtime type match is merged whole. That cast holds because the
                ' same class has the same T, and VolatileData returns that m_data. Any
                ' other source is converted item by item.
                If P.GetType.Equals(Me.GetType) Then
                    m_data.MergeStructure(CType(P.VolatileData, Kernel.Data.GH_Structure(Of T)))
                Else
                    ' The source's paths are kept. Empty branches still create their path and null
                    ' items stay null. Items that fail to convert are reported and left out, which
                    ' shortens their branch.
                    For index As Integer = 0 To P.VolatileData.PathCount - 1
                        Dim path As Kernel.Data.GH_Path = P.VolatileData(index)
                        Dim branch As System.Collections.IList = P.VolatileData.Branch(index)
                        If branch.Count = 0 Then
                            m_data.EnsurePath(path)
                        Else
                            For Each Item As Types.IGH_Goo In branch
                                If Item Is Nothing Then
                                    m_data.Append(Nothing, path)
                                Else
                                    Dim casted As T = Cast_Object(Item)
                                    If casted Is Nothing Then
                                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Data conversion failed from {0} to {1}", Item.TypeName, Me.TypeName))
                                    Else
                                        m_data.Append(casted, path)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' This trims the spare capacity left by the appends.
            m_data.TrimExcess()
        End Sub
        ''' <summary>
        ''' This hook is for parameters without sources. Here it adds nothing, so such a parameter
        ''' ends with no data and, unless optional, with a warning.
        ''' </summary>
        Protected Overridable Sub CollectVolatileData_Custom()

        End Sub
        ''' <summary>
        ''' This is called after either collection path and before PostProcessData, at a point where
        ''' flattening and the other mappings have not yet run.
        ''' </summary>
        Protected Overridable Sub OnVolatileDataCollected()

        End Sub

        ''' <summary>
        ''' VolatileDataDescription uses this to print each item, and null items print as "Null".
        ''' </summary>
        Protected Function Format(ByVal Data As T) As String
            If Data Is Nothing Then Return "Null"
            Return Data.ToString()
        End Function
#End Region
#End Region
#Region "Serialization"
        ''' <summary>
        ''' Entries holding default values are left out: item access, no flatten, graft, reverse or
        ''' simplify, and the default wire display are all written as absence, which Read turns back
        ''' into those defaults. Sources are stored only by InstanceGuid, under indices 0 to
        ''' SourceCount - 1.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            Dim bSuccess As Boolean = MyBase.Write(writer)
            Select Case Me.Access
                Case GH_ParamAccess.item
                Case GH_ParamAccess.list : writer.SetInt32("Access", 1)
                Case GH_ParamAccess.tree : writer.SetInt32("Access", 2)
            End Select
            writer.SetInt32("SourceCount", Me.SourceCount)
            If Me.FlattenData Then writer.SetBoolean("Flat", Me.FlattenData)
            ' Graft is stored as the Mapping number, while flatten keeps its own Flat entry, so
            ' the two are read back independently.
            If m_graft Then writer.SetInt32("Mapping", CInt(GH_DataMapping.Graft))
            If m_reverse Then writer.SetBoolean("Reverse", True)
            If m_simplify Then writer.SetBoolean("Simplify", True)
            If m_wireDisplay <> GH_ParamWireDisplay.default Then writer.SetInt32("WireDisplay", CInt(m_wireDisplay))
            For s As Integer = 0 To Me.SourceCount - 1
                writer.SetGuid("Source", s, m_Sources(s).InstanceGuid)
            Next
            Return bSuccess
        End Function
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            Dim bSuccess As Boolean = MyBase.Read(reader)
            ' Every setting is reset before its entry is looked for, so a missing entry means the
            ' default rather than the value held before Read.
            Me.Access = GH_ParamAccess.item
            Me.FlattenData = False
            If reader.ItemExists("Flat") Then Me.FlattenData = reader.GetBoolean("Flat")
            m_graft = reader.ItemExists("Mapping") AndAlso reader.GetInt32("Mapping") = CInt(GH_DataMapping.Graft)
            m_reverse = reader.ItemExists("Reverse") AndAlso reader.GetBoolean("Reverse")
            m_simplify = reader.ItemExists("Simplify") AndAlso reader.GetBoolean("Simplify")
            m_wireDisplay = GH_ParamWireDisplay.default
            If reader.ItemExists("WireDisplay") Then m_wireDisplay = CType(reader.GetInt32("WireDisplay"), GH_ParamWireDisplay)
            If reader.ItemExists("Access") Then
                ' An unknown Access number leaves item access and adds an error message to the
                ' reader. When there is no Access entry, a List entry set to True still selects
                ' list access.
                Select Case reader.GetInt32("Access")
                    Case 1 : Me.Access = GH_ParamAccess.list
                    Case 2 : Me.Access = GH_ParamAccess.tree
                    Case Else : reader.AddMessage(String.Format("Unknown Parameter Access flag: {0}. Value set to default.", reader.GetInt32("Access")), GH_IO.Serialization.GH_Message_Type.error)
                End Select
            ElseIf reader.ItemExists("List") AndAlso reader.GetBoolean("List") = True Then
                Me.Access = GH_ParamAccess.list
            End If
            ' Only the id of each source is known here, so each one becomes a proxy source.
            ' RelinkProxySources later resolves the proxies against the document.
            Dim SourceCount As Integer = reader.GetInt32("SourceCount")
            For s As Integer = 0 To SourceCount - 1
                Dim sourceGuid As Guid = reader.GetGuid("Source", s)
                Dim pProxy As New GH_ProxyParameter(sourceGuid)
                Me.AddSource(pProxy)
            Next
            Return bSuccess
        End Function
#End Region
    End Class
#End Region
End Namespace
