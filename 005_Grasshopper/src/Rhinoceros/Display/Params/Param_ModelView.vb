Imports System.Windows.Forms
Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display.Params
    ''' <summary>
    ''' Represents a Viewport->Frustum parameter
    ''' </summary>
    Public Class Param_ModelView
        Inherits GH_PersistentGeometryParam(Of ModelView)
        Implements IGH_PreviewObject, IGH_BakeAwareObject

        Sub New()
            MyBase.New(New GH_InstanceDescription("View", "View", "Contains a collection of view frames", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As ModelView
            Return New ModelView
        End Function

#Region "properties"
        ''' <summary>
        ''' Chooses the list the menu shows. It is persisted as a byte under "ViewSource".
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
            ' A file without this key falls back to ModelViewports, matching the property default.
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
        ''' Optional, but recommended, function that exposes the view to the external world.
        ''' This method is ALWAYS called.
        ''' If the value cannot be cast to view, the data object can return a Nothing reference.
        ''' </summary>
        ''' <param name="data">Data to cast to a view</param>
        Protected Overrides Function PreferredCast(data As Object) As ModelView
            Return ModelView.Cast(data)
        End Function


        ''' <summary>
        ''' In this method you can use the Rhino UI to acquire a
        ''' view item from the Rhino model.
        ''' </summary>
        ''' <param name="value">A single item you will need to fill.</param>
        ''' <returns>Return one of the following values based on the
        ''' success of the Get operation:
        ''' Success if an item was assigned to the value.
        ''' Cancel if the user invalidated the data.
        ''' Failure in any other case.
        ''' </returns>
        Protected Overrides Function Prompt_Singular(ByRef value As ModelView) As GH_GetterResult
            Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
            If (doc Is Nothing) Then Return GH_GetterResult.cancel
            Dim go As New Rhino.Input.Custom.GetString()
            go.SetCommandPrompt("Named View Name")
            go.SetCommandPromptDefault("Active View")
            ' Pressing Enter with empty input returns GetResult.Nothing, which picks the active
            ' view.
            go.AcceptNothing(True)
            Dim res As Rhino.Input.GetResult = go.Get()
            If (res = Rhino.Input.GetResult.[Nothing]) Then
                Dim av As Rhino.Display.RhinoView = doc.Views.ActiveView
                If (av Is Nothing) Then Return GH_GetterResult.cancel
                value = New ModelView(av.MainViewport.Id)
                Return GH_GetterResult.success
            ElseIf (res = Rhino.Input.GetResult.String) Then
                Dim name As String = go.StringResult()
                Dim index As Integer = doc.NamedViews.FindByName(name)
                ' An unknown name cancels rather than failing.
                If (index < 0) Then Return GH_GetterResult.cancel
                Dim nv As Rhino.DocObjects.ViewInfo = doc.NamedViews(index)
                If (nv Is Nothing) Then Return GH_GetterResult.cancel
                ' The named view is stored by its NamedViewId, the same id RefreshList uses for
                ' source 0, so a view picked at the prompt is preselected in the menu list.
                value = New ModelView(nv.NamedViewId)
                Return GH_GetterResult.success
            End If
            ' Escape and any other result cancel.
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' In this method you can use the Rhino UI to acquire a list of
        ''' view items from the Rhino model.
        ''' </summary>
        ''' <param name="values">A list of item you will need to fill.</param>
        ''' <returns>Return one of the following values based on the
        ''' success of the Get operation:
        ''' Success if items were assigned to the list.
        ''' Cancel if the user invalidated the data.
        ''' Failure in any other case.
        ''' </returns>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelView)) As GH_GetterResult
            ' Several views are picked through the context menu, so this prompt always cancels.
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
            ' Shown only when nothing is wired in and a Rhino document is open.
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
            ' The controls reference each other through Tag, so each handler finds its partner.
            listBox.Tag = dropDown
            AddHandler dropDown.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged
            dropDown.Items.Clear()
            dropDown.Items.Add("Named Views")
            dropDown.Items.Add("Model Viewports")
            dropDown.Items.Add("Layout Viewports")
            ' The combo items follow VSource order, which also matches the 0, 1, 2 codes in
            ' RefreshList. The handler is already attached, so this can trigger a refresh by
            ' itself.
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
            ' Detached during the rebuild, because Clear and the preselection raise
            ' SelectedIndexChanged. The handler would otherwise overwrite the persistent data and
            ' expire the solution on every step.
            RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
            listBox.BeginUpdate()
            listBox.Items.Clear()
            Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
            If (doc IsNot Nothing) Then
                Dim views As New List(Of ModelView)
                If source = 0 Then
                    ' named views
                    For Each view In doc.NamedViews
                        views.Add(New ModelView(view.NamedViewId))
                    Next
                ElseIf source = 1 Then
                    ' model views
                    For Each view In doc.Views
                        If view.MainViewport.ViewportType <> Rhino.Display.ViewportType.Model Then Continue For
                        ' Only main viewports of model views are listed. Layout pages come under
                        ' source 2.
                        views.Add(New ModelView(view.MainViewport.Id))
                    Next
                ElseIf source = 2 Then
                    ' layout views
                    For Each view In doc.Views
                        If view.MainViewport.ViewportType <> Rhino.Display.ViewportType.PageViewMainViewport Then Continue For
                        views.Add(New ModelView(view.MainViewport.Id))
                    Next
                End If
                For Each item In views.Cast(Of IGH_GeometricGoo)
                    item.LoadGeometry()
                    Dim index As Integer = listBox.Items.Add(item)
                    ' The items are new instances, so stored views are matched by ReferenceID.
                    ' Matching ones stay selected each time the menu opens.
                    For Each selected In PersistentData.AllData(True)
                        If CType(selected, IGH_GeometricGoo).ReferenceID = item.ReferenceID Then
                            listBox.SelectedItems.Add(item)
                            Exit For
                        End If
                    Next
                Next
            End If
            listBox.EndUpdate()
            ' Reattached after EndUpdate, so only user clicks write the persistent data.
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
            ' Recorded before the clear, so undo brings back the previous selection.
            RecordPersistentDataEvent($"Set: {NickName}")
            ' The selection replaces the whole persistent set, and an empty selection leaves it
            ' empty.
            PersistentData.Clear()
            PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelView))
            OnObjectChanged(GH_ObjectEventType.PersistentData)

            Dim dropDown As ComboBox = TryCast(listBox.Tag, ComboBox)
            If dropDown IsNot Nothing Then
                ' Saved only on a selection change. Changing the combo box alone does not alter
                ' the saved source.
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
                Return GH_Exposure.septenary Or GH_Exposure.dropdown
            End Get
        End Property
#End Region

#Region "Icon"
        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_ModelView_24x24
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
                .Title = "Viewport parameter",
                .Description = "Represents a collection of camera frustums. Viewport parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
                .ContactURI = "https://discourse.teltera.com/"
            }
            help.AddRemark("Viewport geometry is a 3D data type. Viewport primitives can have any orientation in world space." & _
                        "A Viewport is defined by a Plane and three numeric domains.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            help.AddRemark("Viewport parameters accept data in multiple formats. When confronted with other kind of geometry" & _
                        "a suitable viewport will be created.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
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
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            Dim util As New GH_BakeUtility(OnPingDocument())
            util.BakeObjects(m_data, att, doc)
            ' Baked ids are appended to the caller's list.
            obj_ids.AddRange(util.BakedIds)
        End Sub

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                ' Saved documents find this parameter by this id, so it must stay fixed.
                Return New Guid("{7069208C-C471-4B82-BAE6-E938F16DACB0}")
            End Get
        End Property
    End Class
End Namespace
