' Supplies the abstract base that every component derives from. The constructor calls
' PostConstructor, which creates the attributes and lets the derived class register its inputs and
' outputs through the nested input and output managers. ComputeData moves the component through
' its solution phases and creates a GH_StructureIterator. The iterator walks the branches and
' items of the inputs, calls SolveInstance once per iteration, and routes each value the derived
' class sets to the right path of the output trees. Preview, baking, runtime messages and menus
' are mostly answered by looping over the params in Params. Read and Write save the data matching
' choice, the optional value table and the params.
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Display
Imports System.IO
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI
Imports My.Resources

Namespace Grasshopper.Kernel
    ''' <summary>
    ''' Most status, preview and bake members below give no state of their own: they loop over
    ''' Params.Input and Params.Output and combine what the params report.
    ''' </summary>
    Public MustInherit Class GH_Component : Inherits GH_ActiveObject : Implements IGH_Component
#Region "Attributes and Member Variables"
        ''' <summary>
        ''' Created in the field initializer with Me as owner, so it exists before the base
        ''' constructor runs PostConstructor. Its Input and Output lists are the live lists that the
        ''' managers, the iterator and the parameter dialog all modify directly.
        ''' </summary>
        Protected m_param_server As New GH_ComponentParamServer(Me)
        Protected m_param_widgets As Boolean = False
        ''' <summary>
        ''' LongestList is the default, and it is also the value Read falls back to when the file
        ''' holds an unknown comparison name.
        ''' </summary>
        Private m_DataComparison As GH_DataComparison = GH_DataComparison.LongestList
#End Region

#Region "Constructors"
        ''' <summary>
        ''' The order of the calls matters. The instance id is emptied first, so InConstructor
        ''' reports True while the params are registered. A real id is assigned only after
        ''' PostConstructor has finished.
        ''' </summary>
        Protected Sub New(ByVal sName As String, ByVal sAbbreviation As String, ByVal sDescription As String, ByVal sCategory As String, ByVal sSubCategory As String)
            MyBase.New(New GH_InstanceDescription(sName, sAbbreviation, sDescription, sCategory, sSubCategory))
            NewInstanceGuid(System.Guid.Empty)
            ' PostConstructor is a virtual call made from the base constructor.
            ' RegisterInputParams and RegisterOutputParams of a derived class therefore run before
            ' the body of that class's own constructor.
            PostConstructor()
            ' A fresh id is assigned here, so InConstructor turns False once construction is
            ' complete.
            NewInstanceGuid()
            ' Every instance subscribes to the shared CanvasFullNamesChanged event. Derived
            ' classes react to it by overriding the empty CanvasFullNamesChanged method.
            AddHandler CentralSettings.CanvasFullNamesChanged, AddressOf CanvasFullNamesChanged
        End Sub
        ''' <summary>
        ''' Runs when the canvas switches between showing full names and nicknames.
        ''' </summary>
        Protected Overridable Sub CanvasFullNamesChanged()
        End Sub
#End Region

#Region "Constructor Factory"
        ''' <summary>
        ''' CreateAttributes must run before the registration calls. FixUpParam links each new
        ''' param's attributes to m_Owner.Attributes, and that would still be Nothing if the order
        ''' were reversed.
        ''' </summary>
        Protected Overridable Sub PostConstructor()
            CreateAttributes()

            ' Each manager is a short-lived wrapper around Me. Its RegisterParam calls append to
            ' Params.Input, in call order, and that order becomes the input index used by GetData.
            RegisterInputParams(New GH_InputParamManager(Me))
            ' Outputs are registered in the same way. Their order fixes the index used by SetData,
            ' SetDataList and SetDataTree.
            RegisterOutputParams(New GH_OutputParamManager(Me))

            ' This notifies the param server once, after both lists are complete, rather than once
            ' per registered param.
            Params.OnParametersChanged()
        End Sub
        ''' <summary>
        ''' Derived classes add their inputs here through the given manager. This runs during
        ''' construction, while InConstructor is True.
        ''' </summary>
        Protected MustOverride Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        ''' <summary>
        ''' Derived classes add their outputs here. The order of the calls determines the output
        ''' indices.
        ''' </summary>
        Protected MustOverride Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)

        Public ReadOnly Property InConstructor() As Boolean Implements IGH_Component.InConstructor
            Get
                ' InstanceGuid is Empty only between the first and second NewInstanceGuid calls in
                ' the constructor. That stretch is the span of PostConstructor.
                Return InstanceGuid = Guid.Empty
            End Get
        End Property

        ''' <summary>
        ''' An attributes object that already exists raises an assertion and is then replaced
        ''' anyway. The new GH_ComponentAttributes is bound to this component.
        ''' </summary>
        Public Overrides Sub CreateAttributes()
            If m_attributes IsNot Nothing Then
                ASSERT(New Guid("{EA6CD117-C685-4eee-BE27-8C3088B91C3D}"), "Attributes already exist")
            End If
            m_Attributes = New GH_ComponentAttributes(Me)
        End Sub

        ''' <summary>
        ''' This returns the same server for the component's whole lifetime. Code that holds on to
        ''' Params.Input sees every later change.
        ''' </summary>
        Public ReadOnly Property Params() As GH_ComponentParamServer Implements IGH_Component.Params
            Get
                Return m_param_server
            End Get
        End Property
#End Region

#Region "GH_ActiveComputeObject implementation"

#Region "Object Status"
        ''' <summary>
        ''' Sealed so that clearing the component always clears the messages of every input and
        ''' output as well. Otherwise RuntimeMessageLevel would keep reporting stale param messages.
        ''' </summary>
        Public NotOverridable Overrides Sub ClearRuntimeMessages()
            MyBase.ClearRuntimeMessages()
            For Each iParam As IGH_Param In Params.Input : iParam.ClearRuntimeMessages() : Next
            For Each iParam As IGH_Param In Params.Output : iParam.ClearRuntimeMessages() : Next
        End Sub

        ''' <summary>
        ''' The reported level is the highest of the component's own level and the level of every
        ''' param. It relies on the numeric order of GH_RuntimeMessageLevel, with Error as the top
        ''' value.
        ''' </summary>
        Public NotOverridable Overrides ReadOnly Property RuntimeMessageLevel() As GH_RuntimeMessageLevel
            Get
                Dim myLevel As GH_RuntimeMessageLevel = MyBase.RuntimeMessageLevel
                ' Error cannot be raised any further, so the param loops are skipped once the
                ' component itself already has an error.
                If myLevel = GH_RuntimeMessageLevel.Error Then Return myLevel

                For Each iParam As IGH_Param In Params.Input
                    ' For example, a component at Warning with an input at Error returns Error as
                    ' soon as that input is reached, and the outputs are not visited.
                    myLevel = Math.Max(myLevel, iParam.RuntimeMessageLevel)
                    If myLevel = GH_RuntimeMessageLevel.Error Then Return GH_RuntimeMessageLevel.Error
                Next
                For Each iParam As IGH_Param In Params.Output
                    myLevel = Math.Max(myLevel, iParam.RuntimeMessageLevel)
                    If myLevel = GH_RuntimeMessageLevel.Error Then Return GH_RuntimeMessageLevel.Error
                Next

                Return myLevel
            End Get
        End Property

        ''' <summary>
        ''' This is a fixed False for every component. It is not overridable here.
        ''' </summary>
        Public ReadOnly Property IsDataProvider() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Dependency is decided only through the inputs, since only they can lead upstream to
        ''' PotentialSource. Outputs are not consulted.
        ''' </summary>
        Public NotOverridable Overrides Function DependsOn(ByVal PotentialSource As IGH_ActiveObject) As Boolean
            For Each iParam As IGH_Param In Params.Input
                If CType(iParam, IGH_ActiveObject).DependsOn(PotentialSource) Then Return True
            Next
            Return False
        End Function
#End Region

#Region "Preview"
        ''' <summary>
        ''' The component counts as preview capable if any input or output is, even though only
        ''' outputs are drawn by DrawViewportWires and DrawViewportMeshes.
        ''' </summary>
        Public Overrides ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                For Each iParam As IGH_Param In Params.Input
                    If PreviewCapable(iParam) Then Return True
                Next
                For Each iParam As IGH_Param In Params.Output
                    If PreviewCapable(iParam) Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>Method for comparing incoming datasets</summary>
        Public Property DataComparison() As GH_DataComparison Implements IGH_Component.DataComparison
            Get
                Return m_DataComparison
            End Get
            Set(ByVal value As GH_DataComparison)
                m_DataComparison = value
            End Set
        End Property

        ''' <summary>
        ''' Only inputs register remote ids. Outputs have no sources of their own to record.
        ''' </summary>
        Public Overrides Sub RegisterRemoteIDs(ByVal iList As GH_GuidTable)
            For Each iParam As IGH_Param In Params.Input
                iParam.RegisterRemoteIDs(iList)
            Next
        End Sub 'RegisterRemoteUUIDs


#End Region

#Region "Preview and baking (IGH_PreviewObject, IGH_BakeAwareObject)"
        ''' <summary>
        ''' The value -1 means no master input is chosen. IsValidMasterParameterIndex checks any
        ''' value against the current input count.
        ''' </summary>
        Public Property MasterParameterIndex() As Integer = -1 Implements IGH_Component.MasterParameterIndex

        ''' <summary>The short text shown under the component, or Nothing.</summary>
        Public Property Message() As String Implements IGH_Component.Message

        ''' <summary>
        ''' For example, with three inputs the valid values are 0, 1 and 2. The default -1 and any
        ''' index left over after inputs were removed both give False.
        ''' </summary>
        Public ReadOnly Property IsValidMasterParameterIndex() As Boolean Implements IGH_Component.IsValidMasterParameterIndex
            Get
                Return MasterParameterIndex >= 0 AndAlso MasterParameterIndex < Params.Input.Count
            End Get
        End Property

        ''' <summary>
        ''' A hidden component draws none of its geometry in the viewports.
        ''' </summary>
        Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
            Get
                ' Hidden is simply the negation of PreviewGeometry, so setting either one changes
                ' the other.
                Return Not PreviewGeometry
            End Get
            Set(ByVal value As Boolean)
                PreviewGeometry = Not value
            End Set
        End Property

        ''' <summary>
        ''' The box is the union of the clipping boxes of all visible preview-capable outputs. If
        ''' there are none, the result stays BoundingBox.Empty.
        ''' </summary>
        Public Overridable ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Dim box As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
                For Each iParam As IGH_Param In Params.Output
                    Dim preview As IGH_PreviewObject = TryCast(iParam, IGH_PreviewObject)
                    If preview IsNot Nothing AndAlso Not preview.Hidden Then box.Union(preview.ClippingBox)
                Next
                Return box
            End Get
        End Property

        ''' <summary>
        ''' Wires are drawn by each visible output in turn. Inputs draw nothing from here.
        ''' </summary>
        Public Overridable Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            For Each iParam As IGH_Param In Params.Output
                Dim preview As IGH_PreviewObject = TryCast(iParam, IGH_PreviewObject)
                If preview IsNot Nothing AndAlso Not preview.Hidden Then preview.DrawViewportWires(args)
            Next
        End Sub

        ''' <summary>Adds the render geometry of this component; components with custom render output override it.</summary>
        Public Overridable Sub AppendRenderGeometry(ByVal args As GH_RenderArgs)
        End Sub

        ''' <summary>
        ''' Mesh drawing follows the same rule as wire drawing: only visible outputs that are
        ''' preview objects are asked to draw.
        ''' </summary>
        Public Overridable Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            For Each iParam As IGH_Param In Params.Output
                Dim preview As IGH_PreviewObject = TryCast(iParam, IGH_PreviewObject)
                If preview IsNot Nothing AndAlso Not preview.Hidden Then preview.DrawViewportMeshes(args)
            Next
        End Sub

        ''' <summary>
        ''' The short overload passes Nothing as the attributes, so the full overload substitutes
        ''' the default bake attributes.
        ''' </summary>
        Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
#End Region

#Region "Geometry Baking"
        Public Overrides Sub BakeGeometry(ByVal iDoc As Rhino.RhinoDoc, ByVal obj_att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Only output params with their preview shown are baked; inputs are never written to the
            ' document. A missing attribute set falls back to the default bake attributes.
            If obj_att Is Nothing Then obj_att = GH_ActiveObject.BakeGeometryDefaultAttributes()
            ' An output is baked only when its preview is shown and it implements
            ' IGH_BakeAwareObject. Every baked object's id is appended to obj_ids.
            For Each iParam As IGH_Param In Params.Output
                If PreviewShown(iParam) AndAlso TypeOf iParam Is IGH_BakeAwareObject Then CType(iParam, IGH_BakeAwareObject).BakeGeometry(iDoc, obj_att, obj_ids)
            Next
        End Sub
#End Region

#Region "Menu"
        ''' <summary>Append items prior to sub-objects.</summary>
        Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As ToolStripDropDown)
            ' The data matching block is always preceded by a separator.
            Menu_AppendSeparator(iMenu)
            ' With only tree and list inputs, the solve loop never advances item indices, so the
            ' matching choice has no effect. The three items are then added without a click
            ' handler and without a check mark.
            If Params.OnlyTreeAndListParameters Then
                'Data Matching Priority
                Menu_AppendGenericMenuItem(iMenu, "Shortest list", Nothing, Component_ShortestList, Nothing, False, False)
                Menu_AppendGenericMenuItem(iMenu, "Longest list", Nothing, Component_LongestList, Nothing, False, False)
                Menu_AppendGenericMenuItem(iMenu, "Cross reference", Nothing, Component_CrossReference, Nothing, False, False)
            Else
                ' Menu_ToggleComparison picks the new mode by reading the item text. These
                ' captions must stay identical to the strings it compares against.
                Menu_AppendGenericMenuItem(iMenu, "Shortest list", AddressOf Menu_ToggleComparison, Component_ShortestList, Nothing, True, m_DataComparison = GH_DataComparison.ShortestList)
                Menu_AppendGenericMenuItem(iMenu, "Longest list", AddressOf Menu_ToggleComparison, Component_LongestList, Nothing, True, m_DataComparison = GH_DataComparison.LongestList)
                Menu_AppendGenericMenuItem(iMenu, "Cross reference", AddressOf Menu_ToggleComparison, Component_CrossReference, Nothing, True, m_DataComparison = GH_DataComparison.CrossReference)
            End If

            'Append Custom Items
            Menu_AppendSeparator(iMenu)
            ' Derived classes place their own items here, between the data matching block and the
            ' parameter manager items.
            AppendAdditionalComponentMenuItems(iMenu)

            'Variable Param Manager
            ParamManager_AppendToMenu(iMenu)

            'Input/Output controls
            Dim inputParam As IGH_Param
            Dim miInput As ToolStripMenuItem
            Dim outputParam As IGH_Param
            Dim miOutput As ToolStripMenuItem
            ' One submenu is added per input, captioned with its nickname. The dropdown of that
            ' submenu is filled by the param itself.
            If Params.Input.Count > 0 Then
                Menu_AppendSeparator(iMenu)
                For Each inputParam In Params.Input
                    ' The submenu is created with no handler of its own. It only serves as a
                    ' container for the param's instance menu.
                    miInput = Menu_AppendGenericMenuItem(iMenu, String.Format("Input: {0}", inputParam.NickName), Nothing, Nothing, Nothing, True, False)
                    inputParam.AppendToInstanceMenu(miInput.DropDown)
                Next
            End If
            ' Outputs receive the same treatment as inputs, in their own separated block after the
            ' inputs.
            If Params.Output.Count > 0 Then
                Menu_AppendSeparator(iMenu)
                For Each outputParam In Params.Output
                    miOutput = Menu_AppendGenericMenuItem(iMenu, String.Format("Output: {0}", outputParam.NickName), Nothing, Nothing, Nothing, True, False)
                    outputParam.AppendToInstanceMenu(miOutput.DropDown)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Components that do not implement IGH_VarParamComponent get nothing here. For the others,
        ''' IsInputVariable and IsOutputVariable decide which manager entries appear.
        ''' </summary>
        Private Sub ParamManager_AppendToMenu(ByVal iMenu As ToolStripDropDown)
            ' Only components implementing IGH_VarParamComponent get the manager items;
            ' IsInputVariable and IsOutputVariable decide which ones appear.
            If TypeOf Me IsNot IGH_VarParamComponent Then Exit Sub

            ' The cast cannot fail here, because of the type test just before it.
            Dim iComponent As IGH_VarParamComponent : iComponent = Me
            Menu_AppendSeparator(iMenu)
            If iComponent.IsInputVariable Then Menu_AppendGenericMenuItem(iMenu, "Input Manager" & ellipses, AddressOf ParamManager_Input_Clicked, ParamManagerInput, Nothing, True, False)
            If iComponent.IsOutputVariable Then Menu_AppendGenericMenuItem(iMenu, "Output Manager" & ellipses, AddressOf ParamManager_Output_Clicked, ParamManagerOutput, Nothing, True, False)
            Menu_AppendSeparator(iMenu)
        End Sub
        ''' <summary>
        ''' Both click handlers only choose a side and hand over to ParamManager_Generic.
        ''' </summary>
        Private Sub ParamManager_Input_Clicked(ByVal sender As Object, ByVal e As EventArgs)
            ParamManager_Generic(GH_VarParamSide.Input)
        End Sub
        Private Sub ParamManager_Output_Clicked(ByVal sender As Object, ByVal e As EventArgs)
            ParamManager_Generic(GH_VarParamSide.Output)
        End Sub
        ''' <summary>
        ''' This method loads the dialog with one proxy per param on the given side. Nothing changes
        ''' if the dialog is cancelled. On OK, it rebuilds that side's param list in the order of
        ''' the surviving proxies, then notifies the server, the component and the solution.
        ''' </summary>
        Private Sub ParamManager_Generic(ByVal side As GH_VarParamSide)
            Dim iComponent As IGH_VarParamComponent : iComponent = Me

            Dim dlg As New GH_VariableParameterManager
            ' The dialog is given the component and the side, so that it can refer back to them.
            dlg.Component = iComponent
            dlg.Side = side
            'Dialog gets current param proxies loaded from component
            'User can add, remove, reorder and edit these nicknames
            'Clicking Ok applies changes.
            dlg.ClearParameters()
            ' pList is the live Params list itself, not a copy. Clearing and refilling it further
            ' down changes the component's params directly.
            Dim pList As List(Of IGH_Param)
            If side = GH_VarParamSide.Input Then
                pList = Params.Input
            Else
                pList = Params.Output
            End If
            ' Each proxy records its param, whether the component treats the param at that index
            ' as variable, and whether its nickname may be edited.
            For i As Integer = 0 To pList.Count - 1
                Dim ev As New GH_VarParamEventArgs(pList(i), side, i)
                Dim bVariable As Boolean = iComponent.IsVariableParam(ev)
                dlg.AddProxy(pList(i), bVariable, pList(i).MutableNickName)
            Next
            ' This gives the component a chance to adjust the filled dialog before it is shown.
            iComponent.ManagerConstructed(side, dlg)

            Call GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
            ' Any result other than OK leaves the params, their connections and the solution
            ' untouched.
            If dlg.ShowDialog <> DialogResult.OK Then Exit Sub

            ' New and kept params are added here in proxy order, which becomes the new param
            ' order.
            Dim final_p_list As New List(Of IGH_Param) 'Index matched to Proxy List!
            ' Params whose connections are severed are collected here.
            Dim invalid_p_list As New List(Of IGH_Param)
            Dim p_proxies As List(Of GH_VariableParamProxy) = dlg.Proxies

            ' A param survives only if a non-deleted proxy carries its InstanceGuid. Params
            ' removed in the dialog or marked deleted lose all their wires.
            For p_index As Integer = 0 To pList.Count - 1
                Dim bDelete As Boolean = True
                For i_index As Integer = 0 To p_proxies.Count - 1
                    If p_proxies(i_index).Deleted Then Continue For
                    If pList(p_index).InstanceGuid = p_proxies(i_index).ID Then
                        bDelete = False
                        Exit For
                    End If
                Next
                If bDelete Then
                    pList(p_index).SeverAllConnections()
                    invalid_p_list.Add(pList(p_index))
                End If
            Next
            ' The proxies are walked in their final order. Deleted proxies are skipped, and blank
            ' ids ask the component for a new param.
            For i_index As Integer = 0 To p_proxies.Count - 1
                If p_proxies(i_index).Deleted Then Continue For

                ' A proxy with a blank id was added in the dialog. ConstructVariable receives the
                ' proxy's index as the position of the new param.
                If p_proxies(i_index).BlankID Then
                    Dim ev As New GH_VarParamEventArgs(Nothing, side, i_index)
                    Dim par As IGH_Param = iComponent.ConstructVariable(ev)
                    ' If the component returns Nothing, the slot is dropped, so the new list is
                    ' shorter than the list of proxies.
                    If par IsNot Nothing Then
                        par.NickName = p_proxies(i_index).NickName
                        final_p_list.Add(par)
                    End If
                Else
                    ' An existing param is found again by its InstanceGuid and keeps its identity
                    ' and wires. Only its nickname is taken from the proxy.
                    For p_index As Integer = 0 To pList.Count - 1
                        If pList(p_index).InstanceGuid = p_proxies(i_index).ID Then
                            pList(p_index).NickName = p_proxies(i_index).NickName
                            final_p_list.Add(pList(p_index))
                            Exit For
                        End If
                    Next
                End If
            Next
            ' The new order replaces the old contents of the same list object. For example,
            ' proxies B, new, A give the params B, the constructed param, A.
            pList.Clear()
            pList.AddRange(final_p_list)

            ' The server is told first, then the component through ParametersModified. The
            ' solution expires last so it recomputes with the new layout.
            Params.OnParametersChanged()
            iComponent.ParametersModified(side)

            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' An empty hook that derived classes override to add menu items of their own.
        ''' </summary>
        Protected Overridable Sub AppendAdditionalComponentMenuItems(ByVal iMenu As ToolStripDropDown)
            'Default does nothing
        End Sub

        ''' <summary>
        ''' Gives the init code (the text typed when the component is placed) to an input as its
        ''' stored value, cast from text by the param's own type, e.g. "5" on a number input.
        ''' </summary>
        Protected Sub AssignInitCodeToInputParameter(ByVal index As Integer, ByVal code As String)
            ' An empty code or an index outside the inputs leaves the params unchanged.
            If String.IsNullOrEmpty(code) Then Return
            If index < 0 OrElse index >= Params.Input.Count Then Return
            ' The param is held as Object, so PersistentData and SetPersistentData below are
            ' late-bound calls resolved at run time.
            Dim param As Object = Params.Input(index)
            ' The reflection check confirms that the param offers SetPersistentData(Object())
            ' before the late-bound call. Params without it are left alone.
            If param.GetType().GetMethod("SetPersistentData", New Type() {GetType(Object())}) Is Nothing Then Return
            param.PersistentData.Clear()
            ' The text goes in as a one-item array, and the param converts it to its own type. For
            ' example, "5" on a number input becomes 5 as its stored value.
            param.SetPersistentData(New Object() {code})
        End Sub

        ''' <summary>
        ''' The mode is chosen from the menu item's text, not from a tag. Choosing the mode that is
        ''' already active returns early, so the solution does not expire for nothing.
        ''' </summary>
        Protected Sub Menu_ToggleComparison(ByVal sender As Object, ByVal e As EventArgs)
            If TypeOf sender IsNot ToolStripMenuItem Then
                ' A sender of another type only raises an assertion here. The cast on the next
                ' line still runs.
                ASSERT(New Guid("{45D19D52-C96E-484a-955E-37E4D35CE889}"), "Event triggered by unknown control class")
            End If
            Dim mi As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            Select Case mi.Text
                Case "Shortest list"
                    If DataComparison = GH_DataComparison.ShortestList Then Exit Sub
                    DataComparison = GH_DataComparison.ShortestList
                Case "Longest list"
                    If DataComparison = GH_DataComparison.LongestList Then Exit Sub
                    DataComparison = GH_DataComparison.LongestList
                Case "Cross reference"
                    If DataComparison = GH_DataComparison.CrossReference Then Exit Sub
                    DataComparison = GH_DataComparison.CrossReference
                Case Else
                    ASSERT(New Guid("{E7048418-9D35-418e-8FDC-9A43B4A90924}"), "Event raised by unknown comparison type menu item.")
            End Select
            ' The solution is expired only when the mode really changed, so the component
            ' recomputes with the new item matching.
            ExpireSolution(True)
        End Sub
#End Region

#Region "Baking"
        ''' <summary>
        ''' An output counts only if it derives from GH_ActiveObject and BakeCapable accepts it.
        ''' Inputs never make a component bakeable.
        ''' </summary>
        Public Overrides ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' Only outputs that are GH_ActiveObject can make the component bakeable.
                For Each iParam As IGH_Param In Params.Output
                    If TypeOf iParam Is GH_ActiveObject Then
                        Dim iBobj As GH_ActiveObject : iBobj = CType(iParam, GH_ActiveObject)
                        If BakeCapable(iBobj) Then Return True
                    End If
                Next
                Return False
            End Get
        End Property
#End Region

#Region "Input/Output"
        ''' <summary>
        ''' The help page is the default HTML built from the description and the parameter list.
        ''' Derived classes can change it by overriding HelpDescription.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim iForm As GH_HtmlFormatter = GenerateDefaultHTML()

            Return iForm.HtmlFormat
        End Function

        ''' <summary>For calls from GenerateDefaultHtml.</summary>
        Protected Overridable ReadOnly Property HelpDescription() As String
            Get
                ' By default the component description is used. An override can supply richer HTML
                ' text.
                Return Description
            End Get
        End Property 'helpDescription

        ''' <summary>For use in the derived class online help.</summary>
        ''' <remarks>Calls helpDescription and generateParameterHelp</remarks>
        Protected Function GenerateDefaultHTML() As HTML.GH_HtmlFormatter
            ' The description is followed by two line breaks and a rule, then the parameter help.
            Dim bd As String = HelpDescription & "<BR><BR><HR>" & lf
            bd &= GenerateParameterHelp()

            Return New Grasshopper.GUI.HTML.GH_HtmlFormatter(Me, Name, bd)
        End Function 'GenerateDefaultHtml
        ''' <summary>Generate Help Html File</summary>
        Protected Function GenerateParameterHelp() As String
            ' Each side gets a heading and a definition list only when it has params. A component
            ' with no params produces an empty string.
            Dim s As String = String.Empty

            If Params.Input.Count > 0 Then
                s &= "Input parameters: <BR>" & lf
                s &= "<dl>" & lf
                For Each param As IGH_Param In Params.Input
                    s &= GenerateParameterHelp(param)
                Next
                s &= "</dl> <BR> <BR>" & lf
            End If
            If Params.Output.Count > 0 Then
                s &= "Output parameters: <BR>" & lf
                s &= "<dl>" & lf
                For Each param As IGH_Param In Params.Output
                    s &= GenerateParameterHelp(param)
                Next
                s &= "</dl> <BR> <BR>" & lf
            End If
            Return s
        End Function 'generateparameterHelp

        ''' <summary>
        ''' Each param gives a definition term with its bold nickname and italic type name, followed
        ''' by a definition holding its description. For example, a number input "A" produces "A" in
        ''' bold with "(Number)" in italics.
        ''' </summary>
        Protected Function GenerateParameterHelp(ByVal param As IGH_Param) As String
            Dim s As String
            Const sFront As String = "  <dt><b> "
            Const sMid As String = " </b><i> ("
            Const sBack As String = ") </i></dt>"
            s = sFront & param.NickName & sMid & param.TypeName & sBack & lf
            Const sDescFront As String = "  <dd> "
            Const sDescBack As String = " </dd>"
            s &= sDescFront & param.Description & sDescBack & lf
            Return s
        End Function 'generateParameterHelp
#End Region
#End Region

#Region "GH_ActiveCore implementation"
#Region "Data Input"
        ''' <summary>
        ''' Downstream objects are reached by expiring the outputs. They are passed False, unlike
        ''' the True used when the component itself is expired from its menus.
        ''' </summary>
        Protected Overrides Sub ExpireDownStreamObjects()
            For Each iParam As IGH_Param In Params.Output
                iParam.ExpireSolution(False)
            Next
        End Sub
        ''' <summary>
        ''' The component's own data is cleared first, then each output's volatile data, so stale
        ''' results do not survive into the next solution.
        ''' </summary>
        Public Overrides Sub ClearData()
            MyBase.ClearData()
            For Each iParam As IGH_Param In Params.Output
                iParam.ClearData()
            Next
        End Sub
        ''' <summary>
        ''' Collection is allowed only from the Blank phase. Collecting means a loop led back into
        ''' this component and is reported as an error. Computed and Failed leave everything as it
        ''' is.
        ''' </summary>
        Public Overrides Sub CollectData()
            Select Case Phase
                Case GH_SolutionPhase.Blank
                    'Can not start collect phase without being blank.
                Case GH_SolutionPhase.Collecting
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Recursive data stream found, this component depends on itself")
                    Exit Sub
                Case GH_SolutionPhase.Computed, GH_SolutionPhase.Failed
                    Exit Sub
            End Select
            ' The phase is set before the inputs collect, so a dependency loop that returns here
            ' finds Collecting and stops.
            Phase = GH_SolutionPhase.Collecting

            ' Each input gathers its data from its sources. Upstream components may be solved
            ' recursively as a result.
            For Each iParam As IGH_Param In Params.Input
                iParam.CollectData()
            Next

            ' Collected is the only phase from which ComputeData goes on to solve.
            Phase = GH_SolutionPhase.Collected
        End Sub
#End Region

#Region "Data Processing"
        ''' <summary>
        ''' The phase rules match CollectData, except that Blank is now an assertion: computing
        ''' needs collected data. Once past them, it selects one of three solve loops, based on the
        ''' access kinds of the inputs.
        ''' </summary>
        Public Overrides Sub ComputeData()
            Select Case Phase
                Case GH_SolutionPhase.Blank
                    ASSERT(New Guid("{4EC42CAC-BA64-4f3f-BE52-0CAC950F40F6}"), "Computation can start only after collection has completed.")
                    Exit Sub
                Case GH_SolutionPhase.Collecting
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Recursive data stream found, this component depends on itself")
                    Exit Sub
                Case GH_SolutionPhase.Computed, GH_SolutionPhase.Failed
                    Exit Sub
            End Select
            ' The run count restarts at zero for each solution, so RunCount tells a derived class
            ' how many SolveInstance calls this solution has made so far.
            Phase = GH_SolutionPhase.Computing
            m_runCount = 0
            ' The previous value is kept and restored in Finally, so a nested solve on the same
            ' thread does not leave the outer component's entry overwritten.
            Dim previousSolver As GH_Component = SolvingComponent.Current
            SolvingComponent.Current = Me
            Try
            ' BeforeSolveInstance runs inside the Try. An exception there still restores the
            ' previous solving component.
            BeforeSolveInstance()

            ' A new iterator is made for each solution. Its per-solution state, such as the
            ' outputs given whole trees, therefore starts fresh each time.
            Dim iterator As New GH_StructureIterator(Me)

            ' A component without inputs is solved exactly once.
            If Params.Input.Count = 0 Then
                RunSolveInstance(iterator)
                AfterSolveInstance()
                Phase = GH_SolutionPhase.Computed
                Exit Sub
            End If

            'Check for null inputs
            'Only non-optional parameters count!
            For Each ghParam As IGH_Param In Params.Input
                ' Optional inputs may be empty. A required input with no data ends the solution
                ' without calling SolveInstance, while the phase is still marked Computed.
                If ghParam.Optional Then Continue For
                If ghParam.VolatileData.IsEmpty Then
                    AfterSolveInstance()
                    Phase = GH_SolutionPhase.Computed
                    Exit Sub
                End If
            Next

            'Solve
            If Params.OnlyTreeParameters Then
                ' When all inputs use tree access, there is nothing to iterate, and SolveInstance
                ' runs once with the whole trees.
                Solution_Compute_TreeOnlyAccess(iterator)
                AfterSolveInstance()
                Phase = GH_SolutionPhase.Computed
                Exit Sub
            ElseIf Params.OnlyTreeAndListParameters Then
                ' When all inputs use tree or list access, one call is made per branch and item
                ' indices are never advanced. The data matching mode therefore plays no part.
                Solution_Compute_TreeAndListAccess(iterator)
                AfterSolveInstance()
                Phase = GH_SolutionPhase.Computed
                Exit Sub
            End If

            'We have some kind of crazy mixture going on.
            Solution_Compute_MixedAccess(iterator)
            ' Any input with item access leads here. AfterSolveInstance and the Computed phase
            ' follow whichever loop ran.
            AfterSolveInstance()
            Phase = GH_SolutionPhase.Computed
            Finally
                ' This always runs, including on the early exits above and on exceptions, so the
                ' thread-static value never keeps pointing at this component after it finished.
                SolvingComponent.Current = previousSolver
            End Try
        End Sub

        ''' <summary>
        ''' Knows the component whose SolveInstance runs on this thread, so objects expired while
        ''' it runs can name it.
        ''' </summary>
        Friend NotInheritable Class SolvingComponent
            ''' <summary>
            ''' ThreadStatic gives each thread its own value. A solve running on one thread is never
            ''' seen as current by another.
            ''' </summary>
            <ThreadStatic> Private Shared m_current As GH_Component
            Private Sub New()
            End Sub
            Public Shared Property Current As GH_Component
                Get
                    Return m_current
                End Get
                Set(value As GH_Component)
                    m_current = value
                End Set
            End Property
        End Class
#Region "New Version"
        ''' <summary>
        ''' Assignments are reset before the single call and gaps are filled after it, so untouched
        ''' outputs still get one null entry.
        ''' </summary>
        Private Sub Solution_Compute_TreeOnlyAccess(ByVal nIterator As GH_StructureIterator)
            nIterator.ResetAssignments()
            RunSolveInstance(nIterator)
            nIterator.EnsureAssignments()
        End Sub
        ''' <summary>
        ''' Each pass resets the assignments, solves, fills gaps, and then moves every non-tree
        ''' input to its next branch. The loop ends when no input has a branch left.
        ''' </summary>
        Private Sub Solution_Compute_TreeAndListAccess(ByVal nIterator As GH_StructureIterator)
            Do
                'object reset
                nIterator.ResetAssignments()

                'derived class instance solve
                RunSolveInstance(nIterator)
                ' Gaps are filled before the branch indices move, while the stream path still
                ' names the branch just solved.
                nIterator.EnsureAssignments()

                'increment branches - we can check Returned since if it's true
                'all list inputs were incremented.
                If nIterator.IncrementBranchIndices = False Then Exit Do

                'runtemp msgs
                nIterator.IncrementIteration()
            Loop
        End Sub
        ''' <summary>
        ''' The inner loop walks the items within the current branch set, following the data
        ''' matching mode. When the items are exhausted, the branches advance and the items restart
        ''' at zero.
        ''' </summary>
        Private Sub Solution_Compute_MixedAccess(ByVal nIterator As GH_StructureIterator)
            Do
                'object reset
                nIterator.ResetAssignments()

                'derived class instance solve
                RunSolveInstance(nIterator)
                ' Gap filling uses the current stream index, so each iteration leaves exactly one
                ' slot in every output.
                nIterator.EnsureAssignments()

                'increment items
                If nIterator.IncrementItemIndices() Then
                    nIterator.IncrementIteration()
                    Continue Do
                End If 'If anything was incremented

                'increment branches
                If nIterator.IncrementBranchIndices() = False Then Exit Do

                'runtemp msgs
                nIterator.IncrementIteration()
            Loop
        End Sub
#End Region

#Region "Active Core Implimentation Specific"
        ''' <summary>
        ''' Derived classes implement geometry computation here.  The GH_IndexList is where
        ''' the component retrieves its input and stored its output.  This GH_IndexList object
        ''' is actually iterated by the GH_Component.ComputeData() method.
        ''' </summary>
        ''' <param name="DA">
        ''' In index list language, this GH_IndexList is of the hightest dimension available to
        ''' this component given the input parameters.  When using calculated parameters, it
        ''' tries to evaluate this GH_IndexList at as high a dimension as possible.
        ''' </param>
        Protected MustOverride Sub SolveInstance(ByVal DA As IGH_DataAccess)

        ''' <summary>
        ''' This is reset to zero at the start of ComputeData and increased before each
        ''' SolveInstance call.
        ''' </summary>
        Private m_runCount As Integer
        ''' <summary>
        ''' Number of SolveInstance calls in the current solution, the running one included.
        ''' </summary>
        Public ReadOnly Property RunCount As Integer
            Get
                Return m_runCount
            End Get
        End Property
        Private Sub RunSolveInstance(ByVal DA As IGH_DataAccess)
            ' The count is raised before the call, so during the first SolveInstance RunCount
            ' already reads 1.
            m_runCount += 1
            SolveInstance(DA)
        End Sub
        ''' <summary>
        ''' Runs once per solution before the first SolveInstance call.
        ''' </summary>
        Protected Overridable Sub BeforeSolveInstance()
        End Sub
        ''' <summary>
        ''' Runs once per solution after the last SolveInstance call.
        ''' </summary>
        Protected Overridable Sub AfterSolveInstance()
        End Sub
#End Region
#End Region
#End Region

#Region "Units/Tolerances"
        Protected Shared Function DocumentTolerance() As Double
            ' The tolerance is read from the active Rhino document at the time of the call, not
            ' from the document that holds this component.
            Return RhUtil.RhinoApp.ActiveDoc.AbsoluteTolerance
        End Function

        Protected Shared Function DocumentAngleTolerance() As Double
            ' The angle tolerance is in radians, read from the active document.
            Return RhUtil.RhinoApp.ActiveDoc.AngleToleranceRadians
        End Function

#End Region

#Region "Value table"
        ''' <summary>
        ''' Stays Nothing until the first GetValue or SetValue. Write skips the chunk while it is
        ''' Nothing or empty.
        ''' </summary>
        Private m_valueTable As GH_SettingsServer
        ''' <summary>
        ''' Named option values of this component, saved with it in the "ValueTable" chunk.
        ''' </summary>
        Private ReadOnly Property ValueTable As GH_SettingsServer
            Get
                ' The table is created lazily and named after the instance id.
                If m_valueTable Is Nothing Then m_valueTable = New GH_SettingsServer(InstanceGuid.ToString(), False)
                Return m_valueTable
            End Get
        End Property
        ''' <summary>
        ''' Each typed getter returns the default when the name is absent. Nothing is stored by a
        ''' read.
        ''' </summary>
        Protected Function GetValue(ByVal name As String, ByVal [default] As Boolean) As Boolean
            Return ValueTable.GetValue(name, [default])
        End Function
        Protected Function GetValue(ByVal name As String, ByVal [default] As Integer) As Integer
            Return ValueTable.GetValue(name, [default])
        End Function
        Protected Function GetValue(ByVal name As String, ByVal [default] As Double) As Double
            Return ValueTable.GetValue(name, [default])
        End Function
        Protected Function GetValue(ByVal name As String, ByVal [default] As String) As String
            Return ValueTable.GetValue(name, [default])
        End Function
        ''' <summary>
        ''' Every setter calls ValuesChanged right after storing, so a component can update its
        ''' message or params to match the new option.
        ''' </summary>
        Protected Sub SetValue(ByVal name As String, ByVal value As Boolean)
            ValueTable.SetValue(name, value)
            ValuesChanged()
        End Sub
        Protected Sub SetValue(ByVal name As String, ByVal value As Integer)
            ValueTable.SetValue(name, value)
            ValuesChanged()
        End Sub
        Protected Sub SetValue(ByVal name As String, ByVal value As Double)
            ValueTable.SetValue(name, value)
            ValuesChanged()
        End Sub
        Protected Sub SetValue(ByVal name As String, ByVal value As String)
            ValueTable.SetValue(name, value)
            ValuesChanged()
        End Sub
        ''' <summary>
        ''' Runs after SetValue and after the values were read from a file, so a component can
        ''' follow its options (message, parameter access...).
        ''' </summary>
        Protected Overridable Sub ValuesChanged()
        End Sub
#End Region

#Region "Read/Write"
        ''' <summary>
        ''' The base data is written first, then the matching mode as text, then the value table,
        ''' then the params.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            Dim iSuccess As Boolean = MyBase.Write(writer)

            Select Case DataComparison
                Case GH_DataComparison.ShortestList
                    writer.SetString("DataComparison", "shortest_list")
                Case GH_DataComparison.LongestList
                    writer.SetString("DataComparison", "longest_list")
                Case GH_DataComparison.CrossReference
                    writer.SetString("DataComparison", "cross_reference")

                Case Else
                    ' An unknown mode is written as "longest_list", with a warning, so that the
                    ' file can still be read back.
                    writer.AddMessage("Component data comparison is an unknown format. Component will not serialize correctly", GH_IO.Serialization.GH_Message_Type.warning)
                    writer.SetString("DataComparison", "longest_list")
            End Select

            ' The chunk is written only when at least one value was set. Read treats a missing
            ' chunk as no values.
            If m_valueTable IsNot Nothing AndAlso m_valueTable.Count > 0 Then m_valueTable.Write(writer.CreateChunk("ValueTable"))

            'call our param server to write input/output params.
            iSuccess = iSuccess And Params.Write(writer)

            Return iSuccess
        End Function

        ''' <summary>
        ''' Read follows the write order for the base data and the mode, then reads the params, and
        ''' only after that the value table.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            'first call base classes' Read() which reads our id's
            Dim iSuccess As Boolean = MyBase.Read(reader)

            'Read data comparisson method from component
            Select Case reader.GetString("DataComparison").ToLowerInvariant
                ' The text is lowercased first, so any casing of the three names is accepted.
                Case "shortest_list"
                    DataComparison = GH_DataComparison.ShortestList
                Case "longest_list"
                    DataComparison = GH_DataComparison.LongestList
                Case "cross_reference"
                    DataComparison = GH_DataComparison.CrossReference

                ' An unrecognised or empty name falls back to LongestList, with a warning, and
                ' reading goes on.
                Case Else
                    reader.AddMessage("Component data comparison is an unknown format. Component will not deserialize correctly", GH_IO.Serialization.GH_Message_Type.warning)
                    DataComparison = GH_DataComparison.LongestList
            End Select

            'call our param server to read input/output params.
            iSuccess = iSuccess And Params.Read(reader)

            ' ValuesChanged runs only when a value table was stored. It comes after the params are
            ' read, so a component can adjust params that already exist.
            Dim valueChunk As GH_IO.Serialization.GH_IReader = reader.FindChunk("ValueTable")
            If valueChunk IsNot Nothing Then
                ValueTable.Read(valueChunk)
                ValuesChanged()
            End If

            'Return the result of our work to the user!
            Return iSuccess

        End Function
#End Region
#Region "Nested classes"
        ''' <summary>
        ''' Fixup yourself a param!
        ''' </summary>
        ''' <remarks></remarks>
        Protected MustInherit Class GH_ParamManager
            ''' <summary>
            ''' The component whose Params lists the manager fills. Each manager is bound to exactly
            ''' one component.
            ''' </summary>
            Protected m_Owner As GH_Component

            ''' <summary>
            ''' Input and output managers answer these from their own list in Params.
            ''' </summary>
            Public MustOverride ReadOnly Property ParamCount() As Integer
            Default Public MustOverride ReadOnly Property Param(ByVal index As Integer) As IGH_Param

            Protected Sub New(ByVal nComponent As GH_Component)
                m_Owner = nComponent
            End Sub

            ''' <summary>
            ''' Names the param, fills in missing nickname and description, and gives it attributes
            ''' linked to the owner if it has none. It does not add the param to any list.
            ''' </summary>
            Protected Sub FixUpParam(ByVal iParam As IGH_Param, ByVal nName As String, Optional ByVal nNickName As String = Nothing, Optional ByVal nDescription As String = Nothing)
                If iParam Is Nothing Then ASSERT(New Guid("{976FD532-DAF5-4a39-8E8F-221583D6C9AF}"), "iParam is a null reference.")
                ' New params are drawn as part of the owner. This is why the owner's attributes
                ' must exist before registration.
                If iParam.Attributes Is Nothing Then iParam.UpdateAttributes(New GH_LinkedParamAttributes(iParam, m_Owner.Attributes))

                iParam.Name = nName

                ' An empty or missing nickname falls back to the name. For example, a name
                ' "Radius" with nickname Nothing gives the nickname "Radius".
                If String.IsNullOrEmpty(nNickName) Then nNickName = nName
                iParam.NickName = nNickName

                ' Nothing and "" are both replaced by the name, so every registered param has a
                ' non-empty description if its name is non-empty.
                If nDescription Is Nothing Then nDescription = ""
                If nDescription.Length = 0 Then nDescription = nName
                iParam.Description = nDescription
            End Sub
        End Class
        ''' <summary>
        ''' The input manager adds params to Params.Input. Unlike the output manager, it sets the
        ''' access kind (item, list or tree) as part of each registration.
        ''' </summary>
        Protected Class GH_InputParamManager : Inherits GH_ParamManager
            Public Sub New(ByVal nOwner As GH_Component)
                MyBase.New(nOwner)
            End Sub
            Public Overrides ReadOnly Property ParamCount() As Integer
                Get
                    Return m_Owner.Params.Input.Count
                End Get
            End Property
            Default Public Overrides ReadOnly Property Param(ByVal index As Integer) As IGH_Param
                Get
                    Return m_Owner.Params.Input(index)
                End Get
            End Property

#Region "Register IGH_Param.."
            ''' <summary>
            ''' The bare overload only appends. It applies no names, no attribute fix-up and no
            ''' access change.
            ''' </summary>
            Public Sub RegisterParam(ByVal iParam As IGH_Param)
                m_Owner.Params.Input.Add(iParam)
            End Sub
            Public Sub RegisterParam(ByVal iParam As IGH_Param, ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                RegisterParam(iParam, sName, sNickName, sDescription, False)
            End Sub
            Public Sub RegisterParam(ByVal iParam As IGH_Param, ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal bListParam As Boolean)
                FixUpParam(iParam, sName, sNickName, sDescription)
                ' The flag maps to list access when True and to item access when False.
                If bListParam Then iParam.Access = GH_ParamAccess.list Else iParam.Access = GH_ParamAccess.item
                RegisterParam(iParam)
            End Sub
#End Region

#Region "Geometry: On..."
            ''' <summary>
            ''' The default array is declared as Point3d() so that the array overload is chosen. A
            ''' Nothing array gives an input without stored values.
            ''' </summary>
            Public Sub Register_PointParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim defV As Rhino.Geometry.Point3d() = Nothing
                Register_PointParam(sName, sNickName, sDescription, defV, bIsList)
            End Sub
            ''' <summary>
            ''' A single nullable default is wrapped in a one-element array and passed to the array
            ''' overload.
            ''' </summary>
            Public Sub Register_PointParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Rhino.Geometry.Point3d?, Optional ByVal bIsList As Boolean = False)
                Register_PointParam(sName, sNickName, sDescription, New Rhino.Geometry.Point3d() {[Default]}, bIsList)
            End Sub
            Public Sub Register_PointParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default]() As Rhino.Geometry.Point3d, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Point()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                ' Each point of the default array becomes one stored value, in order. An empty
                ' array adds none.
                If [Default] IsNot Nothing Then
                    For Each onPoint As Rhino.Geometry.Point3d In [Default]
                        iParam.AddPersistentData(onPoint)
                    Next
                End If
                RegisterParam(iParam)
            End Sub
            Public Sub Register_VectorParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                ' The default is declared as a nullable vector, so the nullable overload is chosen
                ' and nothing is stored.
                Dim defV As Rhino.Geometry.Vector3d? = Nothing
                Register_VectorParam(sName, sNickName, sDescription, defV, bIsList)
            End Sub
            Public Sub Register_VectorParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Rhino.Geometry.Vector3d?, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Vector()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                ' A vector is stored only when a default value is present.
                If [Default] IsNot Nothing Then iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_PlaneParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                ' Planes follow the same pattern: a Nothing default registers the input without a
                ' stored value.
                Dim defV As Rhino.Geometry.Plane? = Nothing
                Register_PlaneParam(sName, sNickName, sDescription, defV, bIsList)
            End Sub
            Public Sub Register_PlaneParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Rhino.Geometry.Plane?, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Plane()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                If [Default] IsNot Nothing Then iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_BoxParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                ' A box default is a reference type. A Nothing box leaves the input without stored
                ' values.
                Dim defV As GH_Box = Nothing
                Register_BoxParam(sName, sNickName, sDescription, defV, bIsList)
            End Sub
            Public Sub Register_BoxParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As GH_Box, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Box()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                If [Default] IsNot Nothing Then iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub

            Public Sub Register_LineParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                ' The line, circle and arc overloads that take no default route through their
                ' nullable overloads with Nothing.
                Dim defL As Rhino.Geometry.Line? = Nothing
                Register_LineParam(sName, sNickName, sDescription, defL, bIsList)
            End Sub
            Public Sub Register_LineParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Rhino.Geometry.Line?, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Line()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                If [Default] IsNot Nothing Then iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_CircleParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim defP As Rhino.Geometry.Circle? = Nothing
                Register_CircleParam(sName, sNickName, sDescription, defP, bIsList)
            End Sub
            Public Sub Register_CircleParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Rhino.Geometry.Circle?, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Circle()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                If [Default] IsNot Nothing Then iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_ArcParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim defP As Rhino.Geometry.Arc? = Nothing
                Register_ArcParam(sName, sNickName, sDescription, defP, bIsList)
            End Sub
            Public Sub Register_ArcParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Rhino.Geometry.Arc?, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Arc()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                If [Default] IsNot Nothing Then iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            ''' <summary>
            ''' Curves, surfaces, breps, meshes, mesh faces and generic geometry take no default
            ''' value. Only the name, the description and the list flag are applied.
            ''' </summary>
            Public Sub Register_CurveParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Curve()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub

            Public Sub Register_SurfaceParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Surface()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            Public Sub Register_BRepParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_BRep()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub

            Public Sub Register_MeshParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Mesh()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            Public Sub Register_MeshFaceParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_MeshFace()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub

            Public Sub Register_GeometryParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Geometry()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
#End Region

#Region "Geometry: On..."
            ''' <summary>
            ''' This overload registers a boolean input with item access and no stored value.
            ''' </summary>
            Public Sub Register_BooleanParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Boolean()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            ''' <summary>
            ''' Passing a default boolean without a list flag gives item access.
            ''' </summary>
            Public Sub Register_BooleanParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Boolean)
                Register_BooleanParam(sName, sNickName, sDescription, [Default], False)
            End Sub
            Public Sub Register_BooleanParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Boolean, ByVal bIsList As Boolean)
                Dim iParam As New Param_Boolean()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                ' Unlike the nullable overloads, the boolean default is always stored.
                iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_IntervalParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Interval()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            ''' <summary>
            ''' The interval default is stored without a check for a missing value.
            ''' </summary>
            Public Sub Register_IntervalParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Rhino.Geometry.Interval?, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Interval()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_2DIntervalParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Interval2D()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            Public Sub Register_IntegerParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Integer()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            ''' <summary>
            ''' The integer, number, string and colour overloads with a default always store it as
            ''' the input's persistent data.
            ''' </summary>
            Public Sub Register_IntegerParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Integer, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Integer()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_DoubleParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Number()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            Public Sub Register_DoubleParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Double, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Number()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_StringParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_String()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            Public Sub Register_StringParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_String()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub
            Public Sub Register_ScriptParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_ScriptVariable()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            Public Sub Register_ColourParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Colour()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
            Public Sub Register_ColourParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal [Default] As Color, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_Colour()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                iParam.AddPersistentData([Default])
                RegisterParam(iParam)
            End Sub

            Public Sub Register_PathParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_StructurePath()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub
#End Region

            ''' <summary>
            ''' Generic inputs accept any data, with the list flag deciding between item and list
            ''' access.
            ''' </summary>
            Public Sub Register_GenericParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                Dim iParam As New Param_GenericObject()
                FixUpParam(iParam, sName, sNickName, sDescription)
                If bIsList Then iParam.Access = GH_ParamAccess.list
                RegisterParam(iParam)
            End Sub

            ' Overloads that take the access itself (item, list or tree) instead of a list flag.
            Public Sub RegisterParam(ByVal iParam As IGH_Param, ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                ' Unlike the flag overload, this accepts tree access as well.
                FixUpParam(iParam, sName, sNickName, sDescription)
                iParam.Access = access
                RegisterParam(iParam)
            End Sub
            Public Sub Register_GenericParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                RegisterParam(New Param_GenericObject(), sName, sNickName, sDescription, access)
            End Sub
            Public Sub Register_IntegerParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                RegisterParam(New Param_Integer(), sName, sNickName, sDescription, access)
            End Sub
            Public Sub Register_DoubleParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                RegisterParam(New Param_Number(), sName, sNickName, sDescription, access)
            End Sub
            Public Sub Register_StringParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                RegisterParam(New Param_String(), sName, sNickName, sDescription, access)
            End Sub
            Public Sub Register_BooleanParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                RegisterParam(New Param_Boolean(), sName, sNickName, sDescription, access)
            End Sub
            Public Sub Register_PointParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                RegisterParam(New Param_Point(), sName, sNickName, sDescription, access)
            End Sub
            Public Sub Register_ColourParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, ByVal access As GH_ParamAccess)
                RegisterParam(New Param_Colour(), sName, sNickName, sDescription, access)
            End Sub
            Public Sub Register_ComplexParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String, Optional ByVal bIsList As Boolean = False)
                ' The complex input goes through the flag overload, so it can only be item or
                ' list.
                RegisterParam(New Param_Complex(), sName, sNickName, sDescription, bIsList)
            End Sub

            ' The Add...Parameter forms: the access is given, the index of the new param returned.
            Public Function AddParameter(ByVal iParam As IGH_Param) As Integer
                ' The param keeps its own name, nickname and description, but an empty nickname or
                ' description is still filled in from the name.
                FixUpParam(iParam, iParam.Name, iParam.NickName, iParam.Description)
                RegisterParam(iParam)
                ' The new param was appended, so its index is the last one. For example, with two
                ' inputs already present it returns 2.
                Return ParamCount - 1
            End Function
            Public Function AddParameter(ByVal iParam As IGH_Param, ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddNumberParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Number()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            ''' <summary>
            ''' The default is stored after registration, on the same param object now in
            ''' Params.Input.
            ''' </summary>
            Public Function AddNumberParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Double) As Integer
                Dim iParam As New Param_Number()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddIntegerParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Integer()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddIntegerParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Integer) As Integer
                Dim iParam As New Param_Integer()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddTextParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_String()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddTextParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As String) As Integer
                Dim iParam As New Param_String()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddBooleanParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Boolean()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddBooleanParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Boolean) As Integer
                Dim iParam As New Param_Boolean()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddGenericParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_GenericObject()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddMatrixParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Matrix()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            ''' <summary>
            ''' Only params that are preview objects can be hidden. Others are left unchanged,
            ''' without an error.
            ''' </summary>
            Public Sub HideParameter(ByVal index As Integer)
                Dim preview As IGH_PreviewObject = TryCast(Param(index), IGH_PreviewObject)
                If preview IsNot Nothing Then preview.Hidden = True
            End Sub
            ''' <summary>
            ''' Each Add form creates the matching param type, registers it with the given access,
            ''' and returns its index. The index can be passed straight to GetData or GetDataList.
            ''' </summary>
            Public Function AddPointParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Point()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddPointParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Rhino.Geometry.Point3d) As Integer
                Dim iParam As New Param_Point()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddVectorParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Vector()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddVectorParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Rhino.Geometry.Vector3d) As Integer
                Dim iParam As New Param_Vector()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddPlaneParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Plane()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddPlaneParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Rhino.Geometry.Plane) As Integer
                Dim iParam As New Param_Plane()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddCurveParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Curve()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddLineParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Line()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddCircleParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Circle()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddMeshParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Mesh()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddSurfaceParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Surface()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddBrepParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Brep()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddBoxParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Box()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            ''' <summary>
            ''' The rectangle, interval, field, path, group, mesh face and 2D interval forms follow
            ''' the same pattern.
            ''' </summary>
            Public Function AddRectangleParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Rectangle()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddIntervalParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Interval()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddIntervalParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Rhino.Geometry.Interval) As Integer
                Dim iParam As New Param_Interval()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddGeometryParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Geometry()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddColourParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Colour()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddColourParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess, ByVal [default] As Color) As Integer
                Dim iParam As New Param_Colour()
                RegisterParam(iParam, name, nickname, description, access)
                iParam.AddPersistentData([default])
                Return ParamCount - 1
            End Function
            Public Function AddFieldParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Field()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddPathParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_StructurePath()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddGroupParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Group()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddMeshFaceParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_MeshFace()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
            Public Function AddInterval2DParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Interval2D()
                RegisterParam(iParam, name, nickname, description, access)
                Return ParamCount - 1
            End Function
        End Class
        ''' <summary>
        ''' Params created by the output manager go to Params.Output. The Register forms here give
        ''' no access, so outputs keep the access their param type starts with.
        ''' </summary>
        Protected Class GH_OutputParamManager : Inherits GH_ParamManager
            Public Sub New(ByVal nOwner As GH_Component)
                MyBase.New(nOwner)
            End Sub
            Public Overrides ReadOnly Property ParamCount() As Integer
                Get
                    Return m_Owner.Params.Output.Count
                End Get
            End Property
            Default Public Overrides ReadOnly Property Param(ByVal index As Integer) As IGH_Param
                Get
                    Return m_Owner.Params.Output(index)
                End Get
            End Property

#Region "Register IGH_Param.."
            ''' <summary>
            ''' The bare overload only appends to the output list.
            ''' </summary>
            Public Sub RegisterParam(ByVal iParam As IGH_Param)
                m_Owner.Params.Output.Add(iParam)
            End Sub
            ''' <summary>
            ''' Names are fixed up first, so the param has attributes before it joins the list.
            ''' </summary>
            Public Sub RegisterParam(ByVal iParam As IGH_Param, ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
#End Region

#Region "Geometry: On..."
            ''' <summary>
            ''' No default values apply to outputs, so each Register form only creates the param
            ''' type and names it.
            ''' </summary>
            Public Sub Register_PointParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Point()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_VectorParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Vector()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_PlaneParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Plane()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub

            Public Sub Register_LineParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Line()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_CircleParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Circle()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_ArcParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Arc()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_CurveParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Curve()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub

            Public Sub Register_SurfaceParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Surface()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_BRepParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_BRep()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub

            Public Sub Register_MeshParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Mesh()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_MeshFaceParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_MeshFace()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub

            Public Sub Register_BoxParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Box()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_GeometryParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Geometry()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
#End Region

#Region "Geometry: On..."
            Public Sub Register_IntervalParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Interval()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_2DIntervalParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Interval2D()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub

            Public Sub Register_BooleanParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Boolean()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub

            Public Sub Register_IntegerParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Integer()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_DoubleParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Number()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_StringParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_String()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_ColourParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_Colour()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_PathParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_StructurePath()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
#End Region

            Public Sub Register_GenericParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                Dim iParam As New Param_GenericObject()
                FixUpParam(iParam, sName, sNickName, sDescription)
                RegisterParam(iParam)
            End Sub
            Public Sub Register_ComplexParam(ByVal sName As String, ByVal sNickName As String, ByVal sDescription As String)
                RegisterParam(New Param_Complex(), sName, sNickName, sDescription)
            End Sub

            ' The Add...Parameter forms: the access is given, the index of the new param returned.
            Public Function AddParameter(ByVal iParam As IGH_Param) As Integer
                FixUpParam(iParam, iParam.Name, iParam.NickName, iParam.Description)
                RegisterParam(iParam)
                Return ParamCount - 1
            End Function
            ''' <summary>
            ''' Here the access is set after the param was added. The input manager sets it before
            ''' adding.
            ''' </summary>
            Public Function AddParameter(ByVal iParam As IGH_Param, ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            ''' <summary>
            ''' The output Add forms all register first and then set the access. They return the new
            ''' index for use with SetData.
            ''' </summary>
            Public Function AddNumberParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Number()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddIntegerParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Integer()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddTextParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_String()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddBooleanParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Boolean()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddGenericParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_GenericObject()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddMatrixParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Matrix()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            ''' <summary>
            ''' Hiding applies only to outputs that are preview objects. Their geometry is then left
            ''' out of the viewport drawing loops above.
            ''' </summary>
            Public Sub HideParameter(ByVal index As Integer)
                Dim preview As IGH_PreviewObject = TryCast(Param(index), IGH_PreviewObject)
                If preview IsNot Nothing Then preview.Hidden = True
            End Sub
            Public Function AddPointParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Point()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddVectorParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Vector()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddPlaneParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Plane()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddCurveParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Curve()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddLineParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Line()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddCircleParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Circle()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddMeshParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Mesh()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddSurfaceParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Surface()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddBrepParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Brep()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddBoxParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Box()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddRectangleParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Rectangle()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddIntervalParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Interval()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddInterval2DParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Interval2D()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddGeometryParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Geometry()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddColourParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Colour()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddFieldParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Field()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddPathParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_StructurePath()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddGroupParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_Group()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
            Public Function AddMeshFaceParameter(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess) As Integer
                Dim iParam As New Param_MeshFace()
                RegisterParam(iParam, name, nickname, description)
                iParam.Access = access
                Return ParamCount - 1
            End Function
        End Class

        ''' <summary>
        ''' Facade to help code creation
        ''' </summary>
        ''' <remarks></remarks>
        Public Class GH_StructureIterator
            Implements IGH_DataAccess

#Region "Member objects & variables"
            ''' <summary>
            ''' The component being solved. All input and output lookups go through its Params.
            ''' </summary>
            Protected m_Parent As GH_Component

            ''' <summary>
            ''' Gets the document of the component being solved.
            ''' </summary>
            Public ReadOnly Property Document As GH_Document
                Get
                    ' The document is resolved through the component on each read.
                    Return m_Parent.OnPingDocument()
                End Get
            End Property
            ''' <summary>
            ''' Starts at zero and is raised after each solve pass except the last. The first
            ''' SolveInstance call sees iteration 0.
            ''' </summary>
            Protected m_Iteration_Count As Integer = 0

            ''' <summary>
            ''' The target of the current iteration: the output path, the item index, and which
            ''' outputs were turned into sub-branches.
            ''' </summary>
            Private m_stream As New GH_StreamTarget()

            ''' <summary>
            ''' Fixed at construction. Inputs added or removed during a solution are not seen by
            ''' this iterator.
            ''' </summary>
            Private m_param_count As Integer = 0 ' total number of input parameters
            ''' <summary>
            ''' Counts inputs with list or tree access.
            ''' </summary>
            Private m_paramlistcount As Integer = 0 ' total number of input parameters that are either list and/or tree
            ''' <summary>
            ''' The access of each input, copied at construction and indexed like Params.Input.
            ''' </summary>
            Private m_param_access As New List(Of GH_ParamAccess)
            ''' <summary>
            ''' The item count of each input's current branch, used to detect item overflow. It is 0
            ''' for an empty input.
            ''' </summary>
            Private m_branch_length As New List(Of Integer)  ' number of items in the currently active branch
            ''' <summary>
            ''' The item index of each input within its current branch. GetData reads the item at
            ''' this position.
            ''' </summary>
            Private m_item_index As New List(Of Integer) ' currently active item index
            ''' <summary>
            ''' The branch index of each input into its volatile data. Tree inputs stay at 0.
            ''' </summary>
            Private m_branch_index As New List(Of Integer) ' currently active branch index
            ''' <summary>
            ''' The current branch list of each input, or Nothing when the input is empty. GetData
            ''' and GetDataList read from this.
            ''' </summary>
            Private m_branch_ref As New List(Of IList) ' reference to the data of the current branch
            ''' <summary>
            ''' One flag per output, marking whether it received data in the current iteration.
            ''' EnsureAssignments fills the outputs still False with nulls.
            ''' </summary>
            Private m_param_set As New List(Of Boolean)
            ' Outputs given a whole tree in this solution: no later iteration fills them with nulls.
            Private ReadOnly m_tree_set As New HashSet(Of Integer)

#End Region

#Region "Constructor and Codeflow Initializer"
            ''' <summary>Creates a new structure iterator</summary>
            ''' <param name="parent">Component that hosts the codeflow</param> 
            Public Sub New(ByVal parent As GH_Component)
                ' All inputs start at branch 0 and item 0, and the first stream path is worked out
                ' from them at the end.
                m_Parent = parent

                m_param_count = m_Parent.Params.Input.Count
                m_paramlistcount = 0

                ' The extrusion flags are sized to the output count, so SetData can index them by
                ' output.
                m_stream.ResetExtrudedFlags(m_Parent.Params.Output.Count)

                m_param_access.Capacity = m_param_count
                m_item_index.Capacity = m_param_count
                m_branch_index.Capacity = m_param_count
                m_branch_ref.Capacity = m_param_count
                ' The assignment flags are created here as well, one False per output, before the
                ' first SolveInstance.
                ResetAssignments()

                ' Each input starts on its first branch.
                For p As Integer = 0 To m_param_count - 1
                    m_item_index.Add(0)
                    m_branch_index.Add(0)
                    m_param_access.Add(Parameter(p).Access)
                    ' Counts every input with list or tree access.
                    If Parameter(p).Access <> GH_ParamAccess.item Then m_paramlistcount += 1
                    ' An empty input gets length 0 and no branch. GetData then returns False for
                    ' it instead of failing.
                    If VolatileData(p).IsEmpty Then
                        m_branch_length.Add(0)
                        m_branch_ref.Add(Nothing)
                    Else
                        m_branch_length.Add(VolatileData(p).Branch(0).Count)
                        m_branch_ref.Add(VolatileData(p).Branch(0))
                    End If
                Next
                ' The first call turns the initial path {-1} into the first target path: either
                ' the master input's first path, or {0} when it has none.
                IncrementStreamPath()
            End Sub
#End Region

#Region "Data Access"
            ''' <summary>
            ''' A short lookup of the live volatile data of an input, by index.
            ''' </summary>
            Private Function VolatileData(ByVal index As Integer) As IGH_Structure
                Return m_Parent.Params.Input(index).VolatileData
            End Function
            Private Function Parameter(ByVal index As Integer) As IGH_Param
                Return m_Parent.Params.Input(index)
            End Function
            ''' <summary>Temporary until the generic unboxing system is impimented.</summary>
            Private Shared Function CastData(Of T)(ByVal [in] As Object, ByRef [out] As T) As Boolean
                ' Conversion order is: exact type match, then the goo's own CastTo, then T's
                ' CastFrom when T is a goo type. Once the exact match fails, [in] must implement
                ' IGH_Goo for the assignment below.
                If TypeOf [in] Is T Then
                    ' A value that already is T is assigned directly, with no conversion.
                    [out] = CType([in], T)
                    Return True
                End If
                ' Past the exact match, the value is treated as IGH_Goo.
                Dim iData As IGH_Goo = [in]
                ' The goo first tries to convert itself into the destination type.
                If iData.CastTo([out]) Then Return True

                ' If T is itself a goo type, T gets a chance to convert from the value instead.
                If GH_TypeLib.t_gh_goo.IsAssignableFrom(GetType(T)) Then
                    ' With no destination object, a new T is created through its parameterless
                    ' constructor and asked to CastFrom the value. It is returned only on success.
                    If [out] Is Nothing Then
                        Dim Q As IGH_Goo = Activator.CreateInstance(GetType(T))
                        If Q.CastFrom(iData) Then
                            [out] = CType(CObj(Q), T)
                            Return True
                        End If
                    Else
                        ' true by reference, probably, so we can cast it and expect it to work
                        If CType(CObj([out]), IGH_Goo).CastFrom(iData) Then Return True
                    End If
                End If

                ' False tells the caller that no conversion applied. GetData and GetDataList then
                ' add an "Invalid cast" error.
                Return False
            End Function
#End Region

#Region "Structure Iteration"
            ''' <summary>
            ''' Sets the output path for the next branch. If a master input has a real branch at its
            ''' current branch index, that input's path is used. Otherwise the path is a one-element
            ''' path one higher than the last. The item index and extrusion flags then start over.
            ''' </summary>
            Private Sub IncrementStreamPath()
                Dim masterparam As Integer = 0 ' master parameter index
                ' FindMasterParameter always returns a non-negative index when it returns True.
                ' The extra check keeps a -1 from being used to index the lists.
                If FindMasterParameter(masterparam) AndAlso masterparam >= 0 Then
                    ' try to find a branch from an input tree structure
                    Dim tmp_data As Grasshopper.Kernel.Data.IGH_Structure = Parameter(masterparam).VolatileData
                    Dim targeti As Integer = m_branch_index(masterparam)
                    ' An empty master input, or one whose branches ran out, gets a synthetic path.
                    ' For example, after {0} the next is {1}. This keeps results of later branches
                    ' apart.
                    If tmp_data.IsEmpty OrElse targeti >= tmp_data.PathCount Then
                        ' we have a tempory data stream
                        m_stream.path = New Grasshopper.Kernel.Data.GH_Path(m_stream.path.InternalPath(0) + 1)
                    Else
                        ' we have a real data stream
                        m_stream.path = tmp_data(m_branch_index(masterparam))
                    End If
                Else
                    ' just make a parent path, we never found a stream
                    m_stream.path = New Grasshopper.Kernel.Data.GH_Path(m_stream.path.InternalPath(0) + 1)
                End If
                ' Each branch starts its output items at index 0.
                m_stream.index = 0
                ' Extrusion is decided per branch. An output grafted by SetDataList in one branch
                ' starts ungrafted in the next.
                m_stream.ResetExtrudedFlags(m_Parent.Params.Output.Count) ' not stored in the same type as others...                
            End Sub
            ''' <summary>
            ''' The master input decides the output paths. With one input, that input is the master.
            ''' Otherwise the only connected input is used if exactly one has sources, and the input
            ''' with the deepest current path is used if not.
            ''' </summary>
            Private Function FindMasterParameter(ByRef index As Integer) As Boolean
                index = -1
                If m_param_count = 0 Then Return False
                If m_param_count = 1 Then
                    index = 0
                    Return True
                End If

                ' Only an input that is the sole one with sources counts here. With two or more
                ' connected inputs, the choice falls to MostComplexParameter.
                Dim p1 As Integer = SingleConnectedParameter()

                If p1 >= 0 Then
                    index = p1
                    Return True
                End If


                Dim p2 As Integer = MostComplexParameter()
                If p2 >= 0 Then
                    index = p2
                    Return True
                End If

                Return False
            End Function
            ''' <summary>
            ''' Returns the index of the only input with sources, or -1 when none or several have
            ''' sources. For example, with inputs A, B, C and only B wired, the result is 1.
            ''' </summary>
            Private Function SingleConnectedParameter() As Integer
                If m_param_count = 0 Then Return -1
                Dim pnum As Integer = -1
                For p As Integer = 0 To m_param_count - 1
                    If Parameter(p).SourceCount > 0 Then
                        If pnum < 0 Then
                            pnum = p
                        Else
                            'Found two valid sources, abort
                            Return -1
                        End If
                    End If
                Next
                Return pnum
            End Function
            ''' <summary>
            ''' Compares the length of each input's path at its current branch, that is, how many
            ''' elements the path has. For example, {0;2} beats {0}. On ties the earlier input wins,
            ''' and if all inputs are empty input 0 is returned.
            ''' </summary>
            Private Function MostComplexParameter() As Integer
                If m_param_count = 0 Then Return -1

                Dim param As Integer = 0
                Dim size As Integer = -1
                Dim bi As Integer
                Dim ti As Integer

                For p As Integer = 0 To m_param_count - 1

                    Dim tree As Grasshopper.Kernel.Data.IGH_Structure = VolatileData(p)
                    ' Empty inputs and inputs whose branch index is past their path count take no
                    ' part in the comparison.
                    If tree.IsEmpty Then Continue For
                    bi = m_branch_index(p)

                    If bi < 0 OrElse bi >= tree.PathCount Then Continue For
                    ti = tree(bi).Length
                    If ti > size Then
                        param = p
                        size = ti
                    End If
                Next

                Return param
            End Function

            ''' <summary>
            ''' Every non-tree input moves to its next branch if it has one. An input already on its
            ''' last branch stays there, so its last branch is reused. The result is True if at
            ''' least one input moved.
            ''' </summary>
            Public Function IncrementBranchIndices() As Boolean
                Dim incremented As Boolean = False
                For p As Integer = 0 To m_param_count - 1
                    If m_param_access(p) <> GH_ParamAccess.tree Then
                        ' For example, an input with 3 branches moves 0 to 1 to 2 and then stops.
                        ' An input with 1 branch never moves. An empty input has PathCount 0, so
                        ' it never moves either.
                        If m_branch_index(p) < (VolatileData(p).PathCount - 1) Then
                            m_branch_index(p) += 1
                            ' The cached branch list and its length follow the new branch index,
                            ' so GetData reads from the new branch.
                            m_branch_ref(p) = VolatileData(p).Branch(m_branch_index(p))
                            UpdateBranchLength(p)
                            incremented = True
                        End If
                    End If
                Next

                ' The path and item indices restart even when nothing moved. The caller ends the
                ' loop in that case, so the new path is not used.
                IncrementStreamPath()
                For p As Integer = 0 To m_param_count - 1
                    m_item_index(p) = 0
                Next

                Return incremented
            End Function
            ''' <summary>
            ''' The output item index is raised first. The data matching mode then decides whether
            ''' another iteration follows on this branch.
            ''' </summary>
            Public Function IncrementItemIndices() As Boolean
                Dim incremented As Boolean = False
                m_stream.index += 1
                Select Case m_Parent.DataComparison
                    Case GH_DataComparison.ShortestList
                        Return IncrementItemIndices_ShortestList()
                    Case GH_DataComparison.LongestList
                        Return IncrementItemIndices_LongestList()
                    Case GH_DataComparison.CrossReference
                        Return IncrementItemIndices_CrossReference(0)
                End Select
                ' A mode outside the three known ones stops the item loop after the first
                ' iteration.
                Return incremented
            End Function
            ''' <summary>
            ''' The loop stops as soon as any item input runs out. For example, with 3 and 5 items,
            ''' the indices go (0,0), (1,1), (2,2), and then the first input overflows, so there are
            ''' 3 iterations.
            ''' </summary>
            Private Function IncrementItemIndices_ShortestList() As Boolean
                Dim incr As Integer = 0
                Dim overflow As Integer = 0
                IncrementItemIndices_All(incr, overflow)
                If incr = 0 Then Return False
                Return (overflow = 0)
            End Function
            ''' <summary>
            ''' The loop continues while any item input still advances. Shorter inputs keep
            ''' repeating their last item. For example, with 3 and 5 items, the first input uses
            ''' item 2 in iterations 3, 4 and 5.
            ''' </summary>
            Private Function IncrementItemIndices_LongestList() As Boolean
                Dim incr As Integer = 0
                Dim overflow As Integer = 0
                IncrementItemIndices_All(incr, overflow)
                Return (incr > 0)
            End Function
            ''' <summary>
            ''' Advances every item input by one and counts how many advanced and how many ran past
            ''' their end. List and tree inputs stay at item 0.
            ''' </summary>
            Private Sub IncrementItemIndices_All(ByRef Increments As Integer, ByRef Overflows As Integer)
                Increments = 0
                Overflows = 0
                For p As Integer = 0 To m_param_count - 1
                    If m_param_access(p) = GH_ParamAccess.item Then
                        m_item_index(p) += 1
                        If m_item_index(p) >= m_branch_length(p) Then
                            ' An input that runs out stays on its last item. For an empty branch
                            ' this gives -1, but GetData returns False for an empty branch before
                            ' it uses the index.
                            m_item_index(p) = m_branch_length(p) - 1 'hold the last item in the branch
                            Overflows += 1
                        Else
                            Increments += 1
                        End If
                    Else
                        m_item_index(p) = 0
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Recursive cross-reference iterator
            ''' </summary>
            ''' <param name="layer">Layer of the tree (Zero based)</param>
            ''' <returns>True if the tree cycled</returns>
            Private Function IncrementItemIndices_CrossReference(ByVal layer As Integer) As Boolean
                ' Works like an odometer, with input 0 as the fastest digit. When one layer wraps,
                ' the next one advances. The result is False once the last layer wraps. For
                ' example, with 2 and 3 items there are 6 iterations: (0,0), (1,0), (0,1), (1,1),
                ' (0,2), (1,2).
                If layer >= m_param_count Then Return False
                Select Case m_param_access(layer)
                    Case GH_ParamAccess.item
                        m_item_index(layer) += 1
                        ' Wrapping resets this layer to item 0 and carries into the next layer.
                        If m_item_index(layer) >= m_branch_length(layer) Then
                            m_item_index(layer) = 0
                            '   rotate the layer up
                            Return IncrementItemIndices_CrossReference(layer + 1)
                        Else
                            Return True
                        End If

                    ' List inputs count in whole branches. Each step gives the next branch, so
                    ' every branch is combined with every item of the other inputs.
                    Case GH_ParamAccess.list
                        m_branch_index(layer) += 1
                        m_item_index(layer) = 0
                        ' Past its last branch, the list input restarts at branch 0 and carries
                        ' into the next layer.
                        If m_branch_index(layer) >= VolatileData(layer).PathCount Then
                            m_branch_index(layer) = 0
                            UpdateBranchReference(layer)
                            '   rotate the layer up
                            Return IncrementItemIndices_CrossReference(layer + 1)
                        Else
                            UpdateBranchReference(layer)
                            Return True
                        End If

                    ' Tree inputs always hold the whole tree, so this layer only passes the carry
                    ' on.
                    Case GH_ParamAccess.tree
                        '   skip this layer, assume it's been preset
                        '   to something valid
                        m_item_index(layer) = 0
                        m_branch_index(layer) = 0
                        UpdateBranchReference(layer)
                        '   rotate the layer up
                        Return IncrementItemIndices_CrossReference(layer + 1)
                End Select

                ' Reached only for an access kind outside item, list and tree. It allows another
                ' iteration.
                Return True
            End Function
            ''' <summary>
            ''' Reloads the cached branch and its length after the branch index of a layer changed.
            ''' </summary>
            Private Sub UpdateBranchReference(ByVal layer As Integer)
                m_branch_ref(layer) = VolatileData(layer).Branch(m_branch_index(layer))
                UpdateBranchLength(layer)
            End Sub
            ''' <summary>
            ''' A Nothing branch counts as 0 items, so item inputs overflow at once instead of
            ''' reading.
            ''' </summary>
            Private Sub UpdateBranchLength(ByVal layer As Integer)
                If m_branch_ref(layer) Is Nothing Then
                    m_branch_length(layer) = 0
                Else
                    m_branch_length(layer) = m_branch_ref(layer).Count
                End If
            End Sub
#End Region

#Region "Data Logging"
            ''' <summary>
            ''' The write position for outputs. It is owned by the iterator and reset per branch by
            ''' IncrementStreamPath.
            ''' </summary>
            Private Class GH_StreamTarget
                ''' <summary>
                ''' Starts at {-1}, so the first synthetic path becomes {0}.
                ''' </summary>
                Public path As New Grasshopper.Kernel.Data.GH_Path(-1)
                ''' <summary>
                ''' The item index within the current output branch, raised once per item iteration.
                ''' </summary>
                Public index As Integer = 0  ' current item index
                ''' <summary>
                ''' One flag per output. True means SetDataList grafted that output in the current
                ''' branch, and later values go into sub-branches.
                ''' </summary>
                Public extruded As New List(Of Boolean) ' whether output parameters are being extruded
                ''' <summary>
                ''' Sizes the list to N outputs, all False.
                ''' </summary>
                Public Sub ResetExtrudedFlags(ByVal N As Integer)
                    extruded.Clear()
                    extruded.Capacity = N
                    For i As Integer = 1 To N
                        extruded.Add(False)
                    Next
                End Sub
            End Class
#End Region
            Public ReadOnly Property Iteration() As Integer Implements IGH_DataAccess.Iteration
                Get
                    ' The zero-based number of the current SolveInstance call within this
                    ' solution.
                    Return m_Iteration_Count
                End Get
            End Property

            ''' <summary>
            ''' Called by the solve loops between passes, never before the first pass.
            ''' </summary>
            Public Sub IncrementIteration()
                m_Iteration_Count += 1
            End Sub

            ''' <summary>
            ''' Marks every output as assigned, so EnsureAssignments adds no nulls after this
            ''' iteration. ResetAssignments clears the marks before the next one.
            ''' </summary>
            Public Sub DisableGapLogic() Implements IGH_DataAccess.DisableGapLogic
                For i As Integer = 0 To m_param_set.Count - 1
                    m_param_set(i) = True
                Next
            End Sub
            ''' <summary>
            ''' Does the same for one output, so only that output is skipped when gaps are filled.
            ''' </summary>
            Public Sub DisableGapLogic(ByVal index As Integer) Implements IGH_DataAccess.DisableGapLogic
                m_param_set(index) = True
            End Sub

            ''' <summary>Calculates target path for output parameter.</summary>
            Public Function ParameterTargetPath(ByVal Param_Index As Integer) As Grasshopper.Kernel.Data.GH_Path Implements IGH_DataAccess.ParameterTargetPath
                    ' An index outside the outputs raises an assertion and returns Nothing instead
                    ' of a path.
                    If Param_Index < 0 OrElse Param_Index >= m_Parent.Params.Output.Count Then
                        ASSERT(New Guid("{DD2C0769-2F34-4e3c-B549-7D82AA8B97CC}"), String.Format("Output parameter Index [{0}] too high or too low for Component {1}.", Param_Index, m_Parent.Name))
                        Return Nothing
                    End If
                    Dim basePath As Grasshopper.Kernel.Data.GH_Path = m_stream.path
                    Dim i As Integer = m_stream.index

                    ' An ungrafted output writes into the stream path itself.
                    If Not m_stream.extruded(Param_Index) Then Return basePath

                    ' A grafted output writes into a sub-branch per item. For example, path {0;1}
                    ' at item 4 gives {0;1;4}.
                    Return basePath.AppendElement(i)

            End Function

            ''' <summary>Item index SetData would use for output parameter Param_Index.</summary>
            Public Function ParameterTargetIndex(ByVal Param_Index As Integer) As Integer Implements IGH_DataAccess.ParameterTargetIndex
                ' This is the stream item index, whichever output is asked about. For grafted
                ' outputs, SetData writes at index 0 of the sub-branch instead.
                Return m_stream.index
            End Function

#Region "SetData(.."
            Public Function SetData(ByVal Param_Name As String, ByVal Data As Object) As Boolean Implements IGH_DataAccess.SetData
                ' The name is looked up among the outputs. An unknown name raises an assertion and
                ' returns False.
                Dim pindex As Integer = m_Parent.Params.IndexOfOutputParam(Param_Name)
                If pindex < 0 Then ASSERT(New Guid("{3699DD78-96BF-4e7c-A5DE-66AA432EE9B6}"), String.Format("Parameter ""{0}"" does not exist.", Param_Name)) : Return False
                Return SetData(pindex, Data)
            End Function
            Public Function SetData(ByVal Param_Index As Integer, ByVal Data As Object) As Boolean Implements IGH_DataAccess.SetData
                ' By default the value goes to the current item index.
                Return SetData(Param_Index, Data, m_stream.index)
            End Function
            Public Function SetData(ByVal Param_Index As Integer, ByVal Data As Object, ByVal item_index_override As Integer) As Boolean Implements IGH_DataAccess.SetData
                If Param_Index < 0 OrElse Param_Index >= m_Parent.Params.Output.Count Then
                    ASSERT(New Guid("{12C58BA1-ECC9-44df-98E6-15AE1D6D83B1}"), String.Format("Output parameter Index [{0}] too high or too low for Component {1}.", Param_Index, m_Parent.Name))
                    Return False
                End If
                ' A negative override is rejected before the output is marked as assigned, so gap
                ' filling still treats the output as empty.
                If item_index_override < 0 Then
                    ASSERT(New Guid("{5BBD57CA-FD29-4b06-A33C-33A1FB291E20}"), "item_index_override in GH_StructureIterator(Of T).SetData() cannot be negative.")
                    Return False
                End If

                ' Marking the output keeps EnsureAssignments from adding a null after this
                ' iteration.
                m_param_set(Param_Index) = True

                Dim targetPath As Grasshopper.Kernel.Data.GH_Path = m_stream.path
                Dim targetIndex As Integer = item_index_override
                ' For a grafted output, the index becomes a sub-branch of the path and the value
                ' goes to index 0 there. For example, {0} with index 2 becomes {0;2}, index 0.
                If m_stream.extruded(Param_Index) Then
                    targetPath = targetPath.AppendElement(targetIndex)
                    targetIndex = 0
                End If
                ' The param itself stores the value at the target position. Its result is returned
                ' unchanged.
                Return m_Parent.Params.Output(Param_Index).AddVolatileData(targetPath, targetIndex, Data)
            End Function
            ''' <summary>
            ''' The name lookup works as for SetData.
            ''' </summary>
            Public Function SetDataList(ByVal Param_Name As String, ByVal Data As IEnumerable) As Boolean Implements IGH_DataAccess.SetDataList
                Dim pindex As Integer = m_Parent.Params.IndexOfOutputParam(Param_Name)
                If pindex < 0 Then ASSERT(New Guid("{09911DD2-F487-4990-AB21-9E59684759B9}"), String.Format("Parameter ""{0}"" does not exist.", Param_Name)) : Return False
                Return SetDataList(pindex, Data)
            End Function
            Public Function SetDataList(ByVal Param_Index As Integer, ByVal Data As IEnumerable) As Boolean Implements IGH_DataAccess.SetDataList
                ' By default the list goes into the sub-branch named after the current item index.
                Return SetDataList(Param_Index, Data, m_stream.index)
            End Function
            Public Function SetDataList(ByVal Param_Index As Integer, ByVal Data As IEnumerable, ByVal child_index_override As Integer) As Boolean Implements IGH_DataAccess.SetDataList
                If Param_Index < 0 OrElse Param_Index >= m_Parent.Params.Output.Count Then
                    ASSERT(New Guid("{7CD6516D-83D6-4c86-B8AB-EE6D7A783B7C}"), String.Format("Output parameter Index [{0}] too high or too low for Component {1}.", Param_Index, m_Parent.Name))
                    Return False
                End If
                ' A negative child index is rejected before anything is marked or grafted.
                If child_index_override < 0 Then
                    ASSERT(New Guid("{C3306B8E-7FB0-4130-91DE-10248C70024F}"), "item_index_override in GH_StructureIterator(Of T).SetData() cannot be negative.")
                    Return False
                End If

                ' Marked as assigned, so this iteration adds no null to the output.
                m_param_set(Param_Index) = True

                Dim targetPath As Grasshopper.Kernel.Data.GH_Path = m_stream.path
                Dim targetindex As Integer = child_index_override
                ' If the output hasn't been extruded yet.
                If Not m_stream.extruded(Param_Index) Then
                    ' Extrude the output and set the flag accordingly
                    m_Parent.Params.Output(Param_Index).VolatileData.Graft(targetPath, True)
                    ' The output is grafted once per branch, at the first list written to it. This
                    ' turns the output's data at the current path into sub-branches, so list
                    ' results and earlier items do not mix.
                    m_stream.extruded(Param_Index) = True
                End If
                ' Each list gets its own sub-branch. For example, path {1} with child index 3 goes
                ' to {1;3}.
                targetPath = targetPath.AppendElement(targetindex)
                targetindex = 0
                Return m_Parent.Params.Output(Param_Index).AddVolatileDataList(targetPath, Data)
            End Function

            ''' <summary>
            ''' The tree merges itself into the output. The output is also remembered for the whole
            ''' solution, so later iterations add no nulls to it.
            ''' </summary>
            Public Function SetDataTree(ByVal Param_Index As Integer, ByVal data_tree As Grasshopper.Kernel.Data.IGH_DataTree) As Boolean Implements IGH_DataAccess.SetDataTree
                If Param_Index < 0 OrElse Param_Index >= m_Parent.Params.Output.Count Then
                    ASSERT(New Guid("{E6A84E37-651D-414b-ACFF-16A1A790F5B4}"), String.Format("Output parameter Index [{0}] too high or too low for Component {1}.", Param_Index, m_Parent.Name))
                    Return False
                End If
                Dim pRef As IGH_Param = m_Parent.Params.Output(Param_Index)
                If pRef Is Nothing Then ASSERT(New Guid("{1D14E997-C203-4de5-9472-60B4118D1824}"), String.Format("Output parameter Index [{0}] does not exist.", Param_Index)) : Return False
                m_param_set(Param_Index) = True
                ' Unlike m_param_set, this set is not cleared between iterations. It lives as long
                ' as this iterator, which is one solution.
                m_tree_set.Add(Param_Index)
                Return data_tree.MergeWithParameter(pRef)
            End Function
            ''' <summary>
            ''' A structure (GH_Structure) goes into the output as it is, paths and all.
            ''' </summary>
            Public Function SetDataTree(ByVal Param_Index As Integer, ByVal tree As Grasshopper.Kernel.Data.IGH_Structure) As Boolean Implements IGH_DataAccess.SetDataTree
                ' The structure is added to the output as it is. It is excluded from gap filling
                ' in the same way as the data tree overload.
                If Param_Index < 0 OrElse Param_Index >= m_Parent.Params.Output.Count Then
                    ASSERT(New Guid("{3C0F4A53-6A0B-4C1E-9E0D-6F1F0B6F2B71}"), String.Format("Output parameter Index [{0}] too high or too low for Component {1}.", Param_Index, m_Parent.Name))
                    Return False
                End If
                m_param_set(Param_Index) = True
                m_tree_set.Add(Param_Index)
                Return m_Parent.Params.Output(Param_Index).AddVolatileDataTree(tree)
            End Function

#End Region

            ''' <summary>
            ''' Writes a typed structure straight into the output's volatile data, with no path
            ''' mapping.
            ''' </summary>
            Public Function BlitData(Of arbitrary As IGH_Goo)(ByVal Param_Index As Integer, ByVal source As Grasshopper.Kernel.Data.GH_Structure(Of arbitrary), ByVal overwrite As Boolean) As Boolean Implements IGH_DataAccess.BlitData
                If Param_Index < 0 OrElse Param_Index >= m_Parent.Params.Output.Count Then
                    ASSERT(New Guid("{8AC7D585-F7FE-413d-AA4D-F4A3BC895815}"), String.Format("Output parameter Index [{0}] too high or too low for Component {1}.", Param_Index, m_Parent.Name))
                    Return False
                End If
                Dim pRef As IGH_Param = m_Parent.Params.Output(Param_Index)
                If pRef Is Nothing Then ASSERT(New Guid("{8AC7D585-F7FE-413d-AA4D-F4A3BC895815}"), String.Format("Output parameter Index [{0}] does not exist.", Param_Index)) : Return False

                Dim dest As Grasshopper.Kernel.Data.IGH_Structure = pRef.VolatileData
                If dest Is Nothing Then ASSERT(New Guid("{97A554C9-26AA-4c86-8C8C-028F4793CB05}"), String.Format("Volatile Data for output parameter index [{0}] hasn't been instantiated yet.", Param_Index)) : Return False
                ' The output's volatile data must already be an GH_Structure of the same goo type,
                ' otherwise nothing is written and the output stays unassigned.
                If Not (TypeOf dest Is Grasshopper.Kernel.Data.GH_Structure(Of arbitrary)) Then ASSERT(New Guid("{A24DB009-1A97-4f70-A337-EC4A1B4BCF29}"), String.Format("Output parameter index [{0}] is of a different type.", Param_Index)) : Return False

                ' The output is marked before writing, so even a Nothing source counts as an
                ' assignment.
                m_param_set(Param_Index) = True

                Dim target As Grasshopper.Kernel.Data.GH_Structure(Of arbitrary) = dest
                ' Overwrite clears the whole output, including data from earlier iterations.
                ' Without it, the source is merged into what is already there.
                If overwrite Then target.Clear()
                If source IsNot Nothing Then target.MergeStructure(source)

                Return True
            End Function
            ''' <summary>
            ''' Recreates one False flag per current output. Every solve loop calls this before each
            ''' SolveInstance.
            ''' </summary>
            Public Sub ResetAssignments()
                m_param_set.Clear()
                m_param_set.Capacity = m_Parent.Params.Output.Count
                For i As Integer = 1 To m_Parent.Params.Output.Count
                    m_param_set.Add(False)
                Next
            End Sub
            ''' <summary>
            ''' Tells SolveInstance whether an output was already set in the current iteration.
            ''' </summary>
            Public ReadOnly Property Assignment(ByVal index As Integer) As Boolean Implements IGH_DataAccess.Assignment
                Get
                    Return m_param_set(index)
                End Get
            End Property 'assignment
            ''' <summary>
            ''' Every output not written in this iteration gets a null entry at the current
            ''' position, or a null list in its sub-branch once extruded. Each output thereby keeps
            ''' one slot per iteration and stays aligned with the inputs. An output given a tree through
            ''' SetDataTree in this solution holds that tree as it is and gets no nulls.
            ''' </summary>
            Public Sub EnsureAssignments()
                For i As Integer = 0 To m_param_set.Count - 1
                    ' Outputs set in this iteration or given a tree are skipped.
                    If m_param_set(i) OrElse m_tree_set.Contains(i) Then Continue For

                    Dim targetPath As Grasshopper.Kernel.Data.GH_Path = m_stream.path
                    Dim targetIndex As Integer = m_stream.index

                    ' A grafted output gets a null list in its own sub-branch, matching what
                    ' SetDataList would have written.
                    If m_stream.extruded(i) Then
                        targetPath = targetPath.AppendElement(targetIndex)
                        targetIndex = 0
                        m_Parent.Params.Output(i).AddVolatileDataList(targetPath, Nothing)

                    Else
                        ' An ungrafted output gets a null item at the current index, so later
                        ' items keep their positions.
                        m_Parent.Params.Output(i).AddVolatileData(targetPath, targetIndex, Nothing)
                    End If
                Next
            End Sub
            'T must implimment IGH_Goo, proper casting operators must be present for an InnerType in T.
            Public Function GetData(Of T)(ByVal Name As String, ByRef Destination As T) As Boolean Implements IGH_DataAccess.GetData
                ' An unknown name gives -1, which the index overload reports as out of bounds.
                Return GetData(Of T)(m_Parent.Params.IndexOfInputParam(Name), Destination)
            End Function
            ''' <summary>
            ''' Reads the current item of an item input and converts it to T. An empty branch or a
            ''' null item gives False without a message. A failed conversion gives False and adds an
            ''' error to the component.
            ''' </summary>
            Public Function GetData(Of T)(ByVal index As Integer, ByRef Destination As T) As Boolean Implements IGH_DataAccess.GetData
                If index < 0 OrElse index >= m_param_count Then ASSERT(New Guid("{453D3E46-7D39-4d5a-9DD1-01492D270F98}"), "GetData<T>(Int32 Index) Index is out of bounds :" & index) : Return False
                ' Calling GetData on a list or tree input is an error in the calling code. It
                ' raises an assertion naming the right method and returns False.
                If m_param_access(index) <> GH_ParamAccess.item Then
                    Select Case m_param_access(index)
                        Case GH_ParamAccess.list
                            ASSERT(New Guid("{E968A7C0-3D4C-495a-BBCA-EE4B57B90E49}"), "You cannot call IGH_DataAccess.GetData() on a List parameter. You have to call GetDataList() instead.")
                        Case GH_ParamAccess.tree
                            ASSERT(New Guid("{BADF4A5B-0AAA-48b6-8E0F-F148F98FF1C1}"), "You cannot call IGH_DataAccess.GetData() on a Tree parameter. You have to call GetDataTree() instead.")
                    End Select
                    Return False
                End If

                Dim current_items As IList = m_branch_ref(index)
                ' Empty inputs, including optional ones left unconnected, return False quietly.
                ' Destination keeps whatever it held before.
                If current_items Is Nothing OrElse current_items.Count = 0 Then Return False

                ' The item index comes from the data matching iteration, so under LongestList a
                ' short input returns its last item again.
                Dim i As Integer = m_item_index(index)
                If i < 0 Or i >= current_items.Count Then
                    ASSERT(New Guid("{F428F6F1-56FD-4686-B110-41A6C6742900}"), "Data index is out of bounds: " & i) : Return False
                End If

                Dim iData As Object = current_items(i)
                If iData Is Nothing Then Return False

                ' See CastData for the order: exact type, then the goo's own conversion, then T's
                ' conversion from the goo.
                If CastData(Of T)(iData, Destination) Then Return True
                m_Parent.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Invalid cast: {0} » {1}", iData.GetType.Name, GetType(T).Name))
                Return False
            End Function
            ''' <summary>
            ''' The name lookup works as for GetData.
            ''' </summary>
            Public Function GetDataList(Of T)(ByVal Name As String, ByVal List As List(Of T)) As Boolean Implements IGH_DataAccess.GetDataList
                Return GetDataList(Of T)(m_Parent.Params.IndexOfInputParam(Name), List)
            End Function
            ''' <summary>
            ''' Appends the current branch of a list input to the caller's list, which is not
            ''' cleared first. Null items are kept as Nothing with a warning. Items that cannot be
            ''' converted are left out with an error, so the list can be shorter than the branch.
            ''' </summary>
            Public Function GetDataList(Of T)(ByVal index As Integer, ByVal List As List(Of T)) As Boolean Implements IGH_DataAccess.GetDataList
                If index < 0 OrElse index >= m_param_count Then ASSERT(New Guid("{6191EC0D-B56E-46e8-946B-80A17066B053}"), "GetDataList<T>(Int32 index) Index is out of bounds :" & index) : Return False
                If List Is Nothing Then ASSERT(New Guid("{4BDBD135-BF4C-4a30-BDB6-8AD1530AC73A}"), "Target List<T> is a null reference, GH_IndexList.GetDataList() can only be called with a constructed List<T>.") : Return False
                If m_param_access(index) <> GH_ParamAccess.list Then
                    Select Case m_param_access(index)
                        Case GH_ParamAccess.item
                            ASSERT(New Guid("{39533C2C-5FD5-4a2e-A906-FEC6D21C10D4}"), "You cannot call IGH_DataAccess.GetDataList() on an Item parameter. You have to call GetData() instead.")
                        Case GH_ParamAccess.tree
                            ASSERT(New Guid("{DABD69D0-6C4B-486e-A7C2-F5F60CED0AEB}"), "You cannot call IGH_DataAccess.GetDataList() on a Tree parameter. You have to call GetDataTree() instead.")
                    End Select
                    Return False
                End If


                Dim path_ref As IList = m_branch_ref(index)
                ' An empty input returns False and leaves the list unchanged.
                If path_ref Is Nothing Then Return False

                Dim ParamType As Type = m_Parent.Params.Input(index).Type
                Dim GetDataType As Type = GetType(T)
                ' When T is exactly the input's data type, the branch is added in one call,
                ' without conversion or null checks.
                If ParamType.Equals(GetDataType) Then
                    List.AddRange(CType(m_branch_ref(index), List(Of T)))
                Else
                    ' Capacity is set for the worst case, in which every item is added.
                    List.Capacity = List.Count + m_branch_ref(index).Count
                    For Each iData As Object In m_branch_ref(index)
                        If iData IsNot Nothing Then
                            Dim goo As T
                            If CastData(iData, goo) Then
                                List.Add(goo)
                            Else
                                m_Parent.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Invalid cast: {0} » {1}", iData.GetType.Name, GetType(T).Name))
                            End If
                        Else
                            m_Parent.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Null data encountered in parameter {0}", m_Parent.Params.Input(index).NickName))
                            List.Add(Nothing)
                        End If
                    Next
                End If

                ' Extra capacity from items that were left out is released.
                List.TrimExcess()
                ' True means the branch existed. It is returned even if some items failed to
                ' convert.
                Return True
            End Function

            ''' <summary>
            ''' The name lookup works as for GetData.
            ''' </summary>
            Public Function GetDataTree(Of T As IGH_Goo)(ByVal Name As String, ByRef Tree As Grasshopper.Kernel.Data.GH_Structure(Of T)) As Boolean Implements IGH_DataAccess.GetDataTree
                Return GetDataTree(Of T)(m_Parent.Params.IndexOfInputParam(Name), Tree)
            End Function
            ''' <summary>
            ''' Returns the input's whole volatile structure. No conversion takes place, so T must
            ''' match the structure's goo type exactly.
            ''' </summary>
            Public Function GetDataTree(Of T As IGH_Goo)(ByVal index As Integer, ByRef Tree As Grasshopper.Kernel.Data.GH_Structure(Of T)) As Boolean Implements IGH_DataAccess.GetDataTree
                If index < 0 OrElse index >= m_param_count Then ASSERT(New Guid("{39385B94-876F-4dda-95ED-3C6C699867BC}"), "GetDataTree<IGH_Goo T>(Int32 index) Index is out of bounds :" & index) : Return False
                If m_param_access(index) <> GH_ParamAccess.tree Then
                    Select Case m_param_access(index)
                        Case GH_ParamAccess.item
                            ASSERT(New Guid("{B3C1B09F-3C54-4108-B732-CEF95C693A0C}"), "You cannot call IGH_DataAccess.GetDataTree() on an Item parameter. You have to call GetData() instead.")
                        Case GH_ParamAccess.list
                            ASSERT(New Guid("{682CD3DC-5FCE-4543-ACDC-571BB3A2A7D8}"), "You cannot call IGH_DataAccess.GetDataTree() on a List parameter. You have to call GetDataList() instead.")
                    End Select
                    Return False
                End If

                If TypeOf (VolatileData(index)) Is Grasshopper.Kernel.Data.GH_Structure(Of T) Then
                    'Static cast
                    Tree = CType(VolatileData(index), Grasshopper.Kernel.Data.GH_Structure(Of T))
                    Return True
                Else
                    'Structures MAY NOT be type converted!
                    Dim ParamType As Type = m_Parent.Params.Input(index).Type
                    Dim GetDataType As Type = GetType(T)
                    ASSERT(New Guid("{E3F5A5D1-1385-4183-A280-6D605C7FF2A2}"), "IGH_DataAccess.GetDataTree() must be called with a correct Type Parameter since it does not perform translations." & lf & _
                                                                        String.Format("The parameter at index ({0}) is of type: {1}", index, ParamType.Name) & lf & _
                                                                        String.Format("You requested type: {0}", GetDataType.Name))
                    Return False
                End If
            End Function 'GetDataTree(Of T)

            ''' <summary>
            ''' These helpers only delegate to GH_ListUtil. They are offered on the iterator so
            ''' SolveInstance can tidy lists read by GetDataList.
            ''' </summary>
            Public Function Util_RemoveNullRefs(Of T)(ByVal L As List(Of T)) As List(Of T)
                Return GH_ListUtil.RemoveNullRefs(Of T)(L)
            End Function
            Public Function Util_CountNullRefs(Of T)(ByVal L As List(Of T)) As Integer   'common
                Return GH_ListUtil.CountNullRefs(Of T)(L)
            End Function
            Public Function Util_CountNonNullRefs(Of T)(ByVal L As List(Of T)) As Integer    'common
                Return GH_ListUtil.CountNonNullRefs(Of T)(L)
            End Function
            ''' <summary>
            ''' Delegates with the required count N. The meaning of the result comes from
            ''' GH_ListUtil.
            ''' </summary>
            Public Function Util_EnsureNonNullCount(Of T)(ByVal L As List(Of T), ByVal N As Integer) As Boolean
                Return GH_ListUtil.EnsureNonNullCount(Of T)(L, N)
            End Function
            ''' <summary>
            ''' Delegates as well. The result is an index into L.
            ''' </summary>
            Public Function Util_FirstNonNullItem(Of T)(ByVal L As List(Of T)) As Integer
                Return GH_ListUtil.FirstNonNullItem(Of T)(L)
            End Function
        End Class
#End Region

    End Class
End Namespace
