Imports System.Windows.Forms
Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display.Params
    ''' <summary>
    ''' Represents a Construction Plane parameter
    ''' </summary>
    Public Class Param_ModelConstructionPlane
        Inherits GH_PersistentGeometryParam(Of ModelConstructionPlane)
        Implements IGH_PreviewObject, IGH_BakeAwareObject

        Sub New()
            MyBase.New(New GH_InstanceDescription("Construction Plane", "CPlane", "Contains a collection of model construction planes", "Params", "Rhino"))
        End Sub

        Protected Overrides Function InstantiateT() As ModelConstructionPlane
            Return New ModelConstructionPlane
        End Function

#Region "properties"
        ''' <summary>
        ''' Selects which list the context menu shows. It is saved as a byte under "ViewSource".
        ''' </summary>
        Private Property ViewSource As VSource = VSource.ModelViewports
#End Region

#Region "persistence"
        ''' <summary>
        ''' Defines where to find the view
        ''' </summary>
        Private Enum VSource
            NamedViews
            ModelViewports
            LayoutViewports
        End Enum

        ''' <summary>
        ''' Override of the read function to support usage of context
        ''' </summary>
        Public Overrides Function Read(reader As GH_IReader) As Boolean
            Dim t As Byte
            ' Files written without this key fall back to ModelViewports, the same default as the
            ' property.
            If Not reader.TryGetByte("ViewSource", t) Then t = CByte(VSource.ModelViewports)
            Me.ViewSource = CType(t, VSource)
            Return MyBase.Read(reader)
        End Function

        ''' <summary>
        ''' Override of the write function to support usage of context
        ''' </summary>
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            writer.SetByte("ViewSource", CByte(ViewSource))
            Return MyBase.Write(writer)
        End Function
#End Region

#Region "input"
        ''' <summary>
        ''' Optional, but recommended, function that exposes the constructionPlane to the external world.
        ''' This method is ALWAYS called.
        ''' If the value cannot be cast to constructionPlane, the data object can return a Nothing reference.
        ''' </summary>
        ''' <param name="data">Data to cast to a constructionPlane</param>
        Protected Overrides Function PreferredCast(data As Object) As ModelConstructionPlane
            Return ModelConstructionPlane.Cast(data)
        End Function


        ''' <summary>
        ''' In this method you can use the Rhino UI to acquire a
        ''' constructionPlane item from the Rhino model.
        ''' </summary>
        ''' <param name="value">A single item you will need to fill.</param>
        ''' <returns>Return one of the following values based on the
        ''' success of the Get operation:
        ''' Success if an item was assigned to the value.
        ''' Cancel if the user invalidated the data.
        ''' Failure in any other case.
        ''' </returns>
        Protected Overrides Function Prompt_Singular(ByRef value As ModelConstructionPlane) As GH_GetterResult
            Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
            If (doc Is Nothing) Then Return GH_GetterResult.cancel
            Dim go As New Rhino.Input.Custom.GetString()
            go.SetCommandPrompt("Named Construction Plane Name")
            go.SetCommandPromptDefault("Active Construction Plane")
            ' Pressing Enter with empty input returns GetResult.Nothing, which picks the active
            ' view's construction plane.
            go.AcceptNothing(True)
            Dim res As Rhino.Input.GetResult = go.Get()
            If (res = Rhino.Input.GetResult.[Nothing]) Then
                Dim av As Rhino.Display.RhinoView = doc.Views.ActiveView
                If (av Is Nothing) Then Return GH_GetterResult.cancel
                value = New ModelConstructionPlane(av.MainViewport.Id)
                Return GH_GetterResult.success
            ElseIf (res = Rhino.Input.GetResult.String) Then
                Dim name As String = go.StringResult()
                Dim index As Integer = doc.NamedConstructionPlanes.Find(name)
                ' An unknown name cancels rather than failing.
                If (index < 0) Then Return GH_GetterResult.cancel
                Dim cp As Rhino.DocObjects.ConstructionPlane = doc.NamedConstructionPlanes(index)
                If (cp Is Nothing) Then Return GH_GetterResult.cancel
                value = New ModelConstructionPlane(cp)
                Return GH_GetterResult.success
            End If
            ' Any other result, such as Escape, cancels.
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' In this method you can use the Rhino UI to acquire a list of
        ''' constructionPlane items from the Rhino model.
        ''' </summary>
        ''' <param name="values">A list of item you will need to fill.</param>
        ''' <returns>Return one of the following values based on the
        ''' success of the Get operation:
        ''' Success if items were assigned to the list.
        ''' Cancel if the user invalidated the data.
        ''' Failure in any other case.
        ''' </returns>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelConstructionPlane)) As GH_GetterResult
            ' Several planes are picked through the context menu instead, so this prompt always
            ' cancels.
            Return GH_GetterResult.cancel
        End Function
#End Region

#Region "UI Methods"
        ''' <summary>
        ''' This populates the right click context menu
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub

        ''' <summary>
        ''' This populates the right click context menu
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            ' The picker is offered only while nothing is wired into the parameter and a Rhino
            ' document is open.
            If SourceCount > 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return
            Dim listBox As New ListBox With {
                .DisplayMember = "Title",
                .BorderStyle = BorderStyle.FixedSingle,
                .Width = CInt(Math.Round(200 * GUI.GH_GraphicsUtil.UiScale)),
                .Height = CInt(Math.Round(100 * GUI.GH_GraphicsUtil.UiScale)),
                .SelectionMode = SelectionMode.MultiExtended,
                .Sorted = True
            }
            AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

            Dim dropDown As New ComboBox With {
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Width = CInt(Math.Round(200 * GUI.GH_GraphicsUtil.UiScale)),
                .Tag = listBox
            }
            ' The two controls point at each other through Tag, so either handler can reach its
            ' partner without fields on the parameter.
            listBox.Tag = dropDown
            AddHandler dropDown.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged
            dropDown.Items.Clear()
            dropDown.Items.Add("Named CPlanes")
            dropDown.Items.Add("Model CPlanes")
            dropDown.Items.Add("Layout CPlanes")
            ' The combo items are in VSource order, so the enum value doubles as the index, and
            ' RefreshList uses the same 0, 1, 2 codes. The change handler is already attached, so
            ' this assignment can itself trigger a refresh.
            dropDown.SelectedIndex = ViewSource
            Menu_AppendCustomItem(menu, dropDown)
            Menu_AppendCustomItem(menu, listBox)
            RefreshList(listBox, ViewSource)
        End Sub

        ''' <summary>
        ''' this will update the list box with the requested model elements
        ''' </summary>
        ''' <param name="listBox">listbox in which to show the items</param>
        ''' <param name="source">requested data source</param>
        Private Sub RefreshList(listBox As ListBox, source As Integer)
            ' Detached while the list is rebuilt. Items.Clear and the preselection below raise
            ' SelectedIndexChanged, and the handler would otherwise rewrite the persistent data
            ' from a half-built selection, record an undo event and expire the solution once per
            ' item.
            RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
            listBox.BeginUpdate()
            listBox.Items.Clear()
            Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
            If (doc IsNot Nothing) Then
                Dim planes As New List(Of ModelConstructionPlane)
                If source = 0 Then
                    ' named views
                    For Each cplane In doc.NamedConstructionPlanes
                        planes.Add(New ModelConstructionPlane(cplane))
                    Next
                ElseIf source = 1 Then
                    ' model views
                    For Each view In doc.Views
                        ' Only the main viewports of model views are listed here. Layout pages
                        ' come under source 2.
                        If view.MainViewport.ViewportType <> Rhino.Display.ViewportType.Model Then Continue For
                        planes.Add(New ModelConstructionPlane(view.MainViewport.Id))
                    Next
                ElseIf source = 2 Then
                    ' layout views
                    For Each view In doc.Views
                        If view.MainViewport.ViewportType <> Rhino.Display.ViewportType.PageViewMainViewport Then Continue For
                        planes.Add(New ModelConstructionPlane(view.MainViewport.Id))
                    Next
                End If
                For Each item In planes.Cast(Of IGH_GeometricGoo)
                    item.LoadGeometry()
                    Dim index As Integer = listBox.Items.Add(item)
                    ' The list holds fresh instances each time, so stored data is matched by
                    ' ReferenceID rather than by object identity. A stored plane is therefore
                    ' preselected again every time the menu opens, as long as its id is listed.
                    For Each selected In PersistentData.AllData(True)
                        If CType(selected, IGH_GeometricGoo).ReferenceID = item.ReferenceID Then
                            listBox.SelectedItems.Add(item)
                            Exit For
                        End If
                    Next
                Next
            End If
            listBox.EndUpdate()
            ' Reattached only after EndUpdate, so only user clicks write the persistent data,
            ' never the rebuild.
            AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        End Sub

        ''' <summary>
        ''' user has selected a different core from the combobox
        ''' </summary>
        Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim box As ComboBox = TryCast(sender, ComboBox)
            If box Is Nothing Then Return
            Dim src As Integer = box.SelectedIndex
            Dim list As ListBox = TryCast(box.Tag, ListBox)
            RefreshList(list, src)
        End Sub

        ''' <summary>
        ''' User changed the selection in the listbox
        ''' </summary>
        Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim listBox As ListBox = TryCast(sender, ListBox)
            If listBox Is Nothing Then Return
            ' The undo record is taken before PersistentData is cleared, so undo restores the
            ' previous selection.
            RecordPersistentDataEvent($"Set: {NickName}")
            ' The selection replaces the whole persistent set, and deselecting everything leaves
            ' it empty.
            PersistentData.Clear()
            PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelConstructionPlane))
            OnObjectChanged(GH_ObjectEventType.PersistentData)

            Dim dropDown As ComboBox = TryCast(listBox.Tag, ComboBox)
            If dropDown IsNot Nothing Then
                ' The source is stored only when the selection changes. Switching the combo box
                ' without picking anything leaves the saved source as it was.
                ViewSource = CType(dropDown.SelectedIndex, VSource)
            End If
            MyBase.OnPingDocument()?.ClearReferenceTable()
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' This populates the right click context menu
        ''' </summary>
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.octonary Or GH_Exposure.dropdown
            End Get
        End Property
#End Region

#Region "Icon"
        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_ModelConstructionPlanes_24x24
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Ok, so you've made your core... maybe you want a custom help document to show
        ''' how your parameter works.
        ''' We've got a pretty flexible help system based on HTML files, so look that up
        ''' if you haven't yet, before solidifying the code shown below.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim help As New GUI.HTML.GH_HtmlFormatter(Me) With {
                .Title = "Construction plane parameter",
                .Description = "Represents a collection of construction planes. Construction plane parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
                .ContactURI = "https://discourse.teltera.com/"
            }
            help.AddRemark("Construction plane geometry is a 3D data type. Construction plane can have any orientation in world space.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            help.AddRemark("Construction plane parameters accept data in multiple formats. When confronted with other kind of geometry like plane, point or vectora suitable construction plane will be created.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            Return help.HtmlFormat()
        End Function

        Private m_hidden As Boolean = False
        Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(value As Boolean)
                m_hidden = value
            End Set
        End Property

        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return Not VolatileData.IsEmpty
            End Get
        End Property

        Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            Preview_DrawMeshes(args)
        End Sub

        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub

        Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                Return Not m_data.IsEmpty
            End Get
        End Property

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Bakes without explicit object attributes.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            Dim util As New GH_BakeUtility(OnPingDocument())
            util.BakeObjects(m_data, att, doc)
            ' Baked ids are appended, and the caller's list keeps what it already held.
            obj_ids.AddRange(util.BakedIds)
        End Sub

        Protected Friend Overrides Function RemoteIdExpired(document As Rhino.RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
            Dim hasExpired As Boolean = False
            ' Phase and runtime messages belong to the top-level object that hosts this parameter.
            ' When there are no attributes, or the owner isn't an active object, this parameter
            ' stands in for it.
            Dim self As IGH_ActiveObject = TryCast(Attributes?.GetTopLevel?.DocObject, IGH_ActiveObject)
            If self Is Nothing Then self = Me
            ' A deletion always expires the parameter and leaves a warning.
            If change.HasFlag(GH_RemoteIdChange.Deleted) Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")
                hasExpired = True
            Else
                ' When the id doesn't resolve to a viewport, viewport and cplane are Nothing and
                ' the comparison below is made against Nothing.
                Dim viewport As ModelViewport = TryCast(ModelContent.FromId(document, id), ModelViewport)
                Dim cplane As ModelConstructionPlane = viewport?.ConstructionPlane
                For Each branch In m_data.Branches
                    For i = 0 To branch.Count - 1
                        Dim value As IGH_GeometricGoo = branch(i)
                        If value Is Nothing Then Continue For
                        If value.ReferenceID <> id Then Continue For
                        ' An item whose stored plane still equals the viewport's current plane is
                        ' left alone.
                        If value.Equals(cplane) Then Continue For

                        hasExpired = True
                        ' For a computed output, every stale item is reloaded in place. Otherwise
                        ' the first match is enough: Exit For leaves only the inner loop, and the
                        ' outer loop moves on to the next branch.
                        If Kind = GH_ParamKind.output AndAlso self.Phase = GH_SolutionPhase.Computed Then
                            value.LoadGeometry(document)
                        Else
                            Exit For
                        End If
                    Next
                Next
            End If
            If Not hasExpired Then Return False

            If Kind = GH_ParamKind.output AndAlso self.Phase = GH_SolutionPhase.Computed Then
                ' this will mark target components for solution on the next solution and will not
                ' incur the cost of creating a solution now.
                ' It also means that we can reset the runtime message and it won't be over written by
                ' any subsequent call to ExpireSolution.
                self.ExpirePreview(False)
                self.ClearRuntimeMessages()
                ClearRuntimeMessages()
                If change.HasFlag(GH_RemoteIdChange.Deleted) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")
                For Each recipient In Recipients
                    recipient.ExpireSolution(False)
                Next
            Else
                ' Inputs and owners that are not yet computed are simply expired. False defers the
                ' recompute.
                ExpireSolution(False)
            End If
            Return True
        End Function
        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                ' Saved documents identify this parameter by this id, so it must never change.
                Return New Guid("{0CD8DCFF-C418-4E20-9B5F-C2AD1E700AC9}")
            End Get
        End Property
    End Class
End Namespace
