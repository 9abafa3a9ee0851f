' Two persistent parameter types: one holds data of any kind in trees, the other holds display
' materials. For the generic parameter, collected source data is copied into the volatile tree,
' then object wrappers are unwrapped or converted to specific goo before referenced data is
' loaded. Persistent values come from context-menu editors whose text is parsed as expressions.
' Saved files get the same unwrapping on read. The same tree drives preview, baking and an
' optional degrees/radians flag that is written only for angle parameters. The shader parameter
' fills its persistent data from the render materials of the active Rhino document, one material
' per menu pick.
Imports System.ComponentModel
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI
Imports Rhino.Geometry
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Render
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Parameter whose items are IGH_Goo of any type; it also previews its tree, bakes items that
    ''' support baking, and can act as an angle input with a degrees toggle.
    ''' </summary>
    Public Class Param_GenericObject
        Inherits GH_PersistentParam(Of IGH_Goo)
        Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Data", "Data", "Contains a collection of generic data", "Params", "Primitive"))
            ' Preview is on by default.
            m_hidden = False
        End Sub

        ''' <summary>
        ''' New instances are empty object wrappers, so an item of unknown type can still be held.
        ''' </summary>
        Protected Overrides Function InstantiateT() As IGH_Goo
            Return New GH_ObjectWrapper()
        End Function

        ''' <summary>
        ''' Raw values are first converted to RhinoCommon-safe objects, then to the matching goo
        ''' type where one is known.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As IGH_Goo
            data = GH_Convert.ToSafeRhinoCommonObject(data)
            Return GH_Convert.ToGoo(data)
        End Function

        ''' <summary>
        ''' Rebuilds the volatile tree from every source on each call, so results never pile up
        ''' across solutions.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_FromSources()
            Me.VolatileData.Clear()

            If (Me.SourceCount = 0) Then
                Return
            End If

            For Each item As IGH_Param In Sources

                item.CollectData()

                ' A source that failed to collect or compute adds nothing, but the remaining
                ' sources are still read.
                If item.Phase <> GH_SolutionPhase.Collected AndAlso item.Phase <> GH_SolutionPhase.Computed Then Continue For

                ' This check passes when the source's runtime type is Param_GenericObject or one
                ' it derives from; then its tree is merged as a whole instead of item by item.
                If (item.GetType().IsAssignableFrom(GetType(Param_GenericObject))) Then
                    m_data.MergeStructure(CType(item.VolatileData, GH_Structure(Of IGH_Goo)))
                Else

                    ' Other sources are copied branch by branch, keeping each path; the items are
                    ' added by reference, not duplicated.
                    For i As Integer = 0 To item.VolatileData.PathCount - 1
                        Dim path As GH_Path = item.VolatileData(i)
                        Dim list As System.Collections.IList = item.VolatileData.Branch(i)
                        ' An empty branch still gets its path, so empty branches survive into this
                        ' parameter.
                        If list.Count = 0 Then
                            m_data.EnsurePath(path)
                        Else
                            ' The list is sized up front to the branch count, to avoid growing it
                            ' while appending.
                            Dim list2 As List(Of IGH_Goo) = New List(Of IGH_Goo)(list.Count)

                            For Each item2 As IGH_Goo In list
                                list2.Add(item2)
                            Next

                            m_data.AppendRange(list2, path)
                        End If
                    Next
                End If
            Next

            ' Releases unused list capacity once all sources are merged.
            m_data.TrimExcess()
        End Sub

        ''' <summary>
        ''' Wrappers are unwrapped first, so that loading referenced data and the base handling both
        ''' see the specific goo types rather than wrappers.
        ''' </summary>
        Protected Overrides Sub OnVolatileDataCollected()
            GenericDataCleanup(m_data)
            LoadVolatileReferencedData()
            MyBase.OnVolatileDataCollected()
        End Sub

        ''' <summary>
        ''' Replaces object wrappers in place. A wrapper with no value becomes a null item, and a
        ''' wrapper around goo becomes that goo. Any other wrapper has its value passed to
        ''' GH_Convert.ToGoo and is replaced only if that returns something; otherwise it stays as
        ''' it is. Items that are not wrappers are never touched. A null tree is ignored.
        ''' </summary>
        Public Shared Sub GenericDataCleanup(ByVal data As GH_Structure(Of IGH_Goo))
            If (data Is Nothing) Then Return

            ' Indexed loops are used because each slot may be overwritten in place while walking
            ' the tree.
            For branch As Integer = 0 To data.PathCount - 1
                For item As Integer = 0 To data.Branches(branch).Count - 1
                    Dim candidate As IGH_Goo = data.Branches(branch)(item)

                    If Not candidate Is Nothing AndAlso TypeOf candidate Is GH_ObjectWrapper Then
                        Dim wrapper As GH_ObjectWrapper = CType(candidate, GH_ObjectWrapper)

                        If wrapper.Value Is Nothing Then
                            data.Branches(branch)(item) = Nothing
                        Else

                            If TypeOf wrapper.Value Is IGH_Goo Then
                                data.Branches(branch)(item) = CType(wrapper.Value, IGH_Goo)
                            Else
                                ' The argument here is wrapper.Value, not the wrapper item itself.
                                Dim goo As IGH_Goo = GH_Convert.ToGoo(wrapper.Value)

                                ' When ToGoo finds no matching type, the wrapper is left in place,
                                ' so unknown objects still flow through.
                                If Not goo Is Nothing Then
                                    data.Branches(branch)(item) = goo
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End Sub

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Generic Data"
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Shown in the tertiary group of the panel and in its drop-down.
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim help As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
            help.Title = "Object parameter"
            help.Description = "Represents a collection of... well, anything really. This parameter type will happily eat whatever you decide to feed it. As a result, the preview of this parameter may be incomplete as it might fail to recognize some data types that could -under ideal circumstances- have been displayed in the viewport."
            help.ContactURI = "https://forum.example/"
            help.AddRemark("This is the only parameter type that does not duplicate its input data. If the data is a primitive type such as Double, Integer, String or any other Structure or MarshalByRef type, a copy will be made automatically, but all class instances will simply be referenced. Only after the data has been converted back into specific types can copies once more be made. <BR>" + Environment.NewLine + "This is only really a problem with components that operate on the actual data of Object parameters. The standard library that ships with this plugin has no such components.", GH_HtmlFormatterPalette.Red, GH_HtmlFormatterPalette.White)
            Return help.HtmlFormat()
        End Function

        ''' <summary>
        ''' Adds the Degrees toggle after the base items, but only when the parameter is flagged as
        ''' an angle input.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
            MyBase.AppendAdditionalMenuItems(menu)

            If (Me.AngleParameter) Then
                ' The new item is checked while UseDegrees is True, and is repositioned relative
                ' to the Simplify, Graft, Flatten and Reverse items.
                GH_DocumentObject.Menu_MoveItem(GH_DocumentObject.Menu_AppendItem(menu, "Degrees", New EventHandler(AddressOf Me.Menu_DegreesClicked), My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees), {"Simplify", "Graft", "Flatten", "Reverse"})
            End If
        End Sub

        ''' <summary>
        ''' Toggles between degrees and radians, records undo first, then expires the solution so
        ''' downstream results recompute.
        ''' </summary>
        Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)

            If (Me.UseDegrees) Then
                Me.RecordUndoEvent("Use Radians")
                ' The swap is a case-sensitive text replace. For example, "Angle in degrees"
                ' becomes "Angle in radians", while a description that lacks the lowercase word is
                ' left unchanged.
                Me.Description = Me.Description.Replace("degrees", "radians")
            Else
                Me.RecordUndoEvent("Use Degrees")
                Me.Description = Me.Description.Replace("radians", "degrees")
            End If

            Me.UseDegrees = Not Me.UseDegrees
            Me.ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Gates the Degrees menu item, the degrees state tag and whether UseDegrees is written to
        ''' file.
        ''' </summary>
        Public Property AngleParameter() As Boolean
            Get
                Return Me._AngleParameter
            End Get
            Set(ByVal value As Boolean)
                Me._AngleParameter = value
            End Set
        End Property
        Private _AngleParameter As Boolean

        ''' <summary>
        ''' Only meaningful while AngleParameter is True. Read resets it to False when the file has
        ''' no stored value.
        ''' </summary>
        Public Property UseDegrees() As Boolean
            Get
                Return Me._UseDegrees
            End Get
            Set(ByVal value As Boolean)
                Me._UseDegrees = value
            End Set
        End Property
        Private _UseDegrees As Boolean

        Public Overrides ReadOnly Property StateTags As GH_StateTagList
            Get
                Dim states As GH_StateTagList = MyBase.StateTags

                ' The degrees tag appears only when both flags are set, so a stale UseDegrees on a
                ' non-angle parameter shows nothing.
                If (Me.AngleParameter AndAlso Me.UseDegrees) Then
                    Dim tag As New GH_StateTag_Degrees()
                    states.Add(tag)
                End If

                Return states
            End Get
        End Property

        ''' <summary>
        ''' Viewport prompting is not offered for generic data; both prompts cancel at once.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_Goo)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As IGH_Goo) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Builds the single-value text editor. It is prefilled with the sole persistent item's
        ''' text only when exactly one item exists; otherwise it starts empty.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim str As String = String.Empty

            If (Me.PersistentDataCount = 1) Then
                Dim item As IGH_Goo = Me.PersistentData.FirstItem(False)

                If Not item Is Nothing Then
                    str = item.ToString()
                End If
            End If

            Dim item2 As New ToolStripMenuItem("Set Data Item")
            GH_DocumentObject.Menu_AppendTextItem(item2.DropDown, str, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SingleGenericValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Me.Menu_SingleGenericValueTextChanged), True, 200, True)
            Return item2
        End Function

        ''' <summary>
        ''' Live validation: empty text counts as valid because it simply clears the data, while
        ''' text that does not parse to a non-empty variant turns red.
        ''' </summary>
        Protected Sub Menu_SingleGenericValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)

            If (iText.Length = 0) Then
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
            Else
                Dim item As GH_Variant = GH_Convert.ParseExpression(iText, False)

                If Not item Is Nothing AndAlso Not item.Type = GH_VariantType.empty Then
                    DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
                Else
                    DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
                End If
            End If
        End Sub

        ''' <summary>
        ''' Return replaces all persistent data with at most one parsed item. Empty or unparsable
        ''' text leaves the data empty.
        ''' </summary>
        Protected Sub Menu_SingleGenericValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Return
                    e.Handled = True
                    Me.PersistentData.Clear()
                    Dim str As String = sender.Text

                    If (str.Length > 0) Then
                        Dim parsed As GH_Variant = GH_Convert.ParseExpression(str, False)
                        If (Not parsed Is Nothing AndAlso Not parsed.Type = GH_VariantType.empty) Then
                            Me.PersistentData.Append(parsed.ToGoo())
                        End If
                    End If

                    Me.OnObjectChanged(GH_ObjectEventType.PersistentData)

                    ' The menu closes only when exactly Shift or exactly Control is held. Holding
                    ' both together matches neither comparison, so the menu stays open.
                    If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
                        sender.CloseEntireMenuStructure()
                    End If

                    Me.ExpireSolution(True)
                    Return

                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
                    Return
            End Select
        End Sub

        ''' <summary>
        ''' Builds the multi-line editor from the persistent tree as text, keeping every path,
        ''' including empty branches.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Dim multiline As GH_MultilineGooEditor = New GH_MultilineGooEditor()
            Dim strs As GH_Structure(Of GH_String) = New GH_Structure(Of GH_String)

            For i As Integer = 0 To Me.PersistentData.PathCount - 1
                Dim path As GH_Path = Me.PersistentData.Path(i)
                Dim list As List(Of IGH_Goo) = Me.PersistentData.Branches(i)
                strs.EnsurePath(path)
                If Not list Is Nothing Then

                    For j As Integer = 0 To list.Count - 1
                        Dim candidate As IGH_Goo = list.Item(j)

                        If candidate Is Nothing Then
                            strs.Append(Nothing, path)
                        ElseIf TypeOf candidate Is GH_String Then
                            ' Strings are quoted, so that on Return the expression parser reads
                            ' them back as strings. For example, a value of abc is shown as "abc".
                            strs.Append(New GH_String(String.Format("""{0}""", CType(candidate, GH_String).Value)), path)
                        Else
                            Dim emitProxy As IGH_GooProxy = candidate.EmitProxy()
                            ' Items whose proxy is missing or cannot be parsed back appear as
                            ' blank entries, since their text could not be turned into data again.
                            If (emitProxy Is Nothing OrElse Not emitProxy.IsParsable) Then
                                strs.Append(Nothing, path)
                            Else
                                strs.Append(New GH_String(emitProxy.FormatInstance()), path)
                            End If
                        End If
                    Next
                End If
            Next

            multiline.SetDataTree(strs)
            Dim item As New ToolStripMenuItem("Set Multiple Data Items")
            GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, multiline, AddressOf Me.Menu_MultiValueKeyDown)
            Return item
        End Function

        ''' <summary>
        ''' Return turns each edited line back into data and replaces the whole persistent tree.
        ''' Escape only closes the menu.
        ''' </summary>
        Protected Sub Menu_MultiValueKeyDown(ByVal sender As GH_MenuCustomControl, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Return
                    Dim gHMultilineGooEditor As GH_MultilineGooEditor = TryCast(sender.Control, GH_MultilineGooEditor)
                    If gHMultilineGooEditor Is Nothing Then
                        Exit Sub
                    End If

                    ' Undo is recorded before any change, so the earlier tree can be restored.
                    Me.RecordPersistentDataEvent("Set Multiple Data Items")
                    Dim ghStructure As GH_Structure(Of GH_String) = gHMultilineGooEditor.GetDataTree(Of GH_String)()
                    Dim gHStructure2 As New GH_Structure(Of IGH_Goo)()

                    For i As Integer = 0 To ghStructure.PathCount - 1
                        Dim path As GH_Path = ghStructure.Path(i)
                        Dim list As List(Of GH_String) = ghStructure.Branches(i)
                        gHStructure2.EnsurePath(path)

                        For j As Integer = 0 To list.Count - 1
                            If list.Item(j) Is Nothing Then
                                gHStructure2.Append(Nothing, path)
                                Continue For
                            End If

                            Dim value As String = list.Item(j).Value

                            ' Blank lines become null items, so item positions within a branch are
                            ' preserved.
                            If String.IsNullOrEmpty(value) Then
                                gHStructure2.Append(Nothing, path)
                            Else
                                Dim parsed As GH_Variant = GH_Convert.ParseExpression(value, False)
                                ' Text that does not parse as an expression is kept as a plain
                                ' string rather than dropped.
                                If parsed Is Nothing OrElse parsed.Type = GH_VariantType.empty Then
                                    gHStructure2.Append(New GH_String(value), path)
                                Else
                                    gHStructure2.Append(parsed.ToGoo(), path)
                                End If
                            End If
                        Next
                    Next

                    ' The old data is cleared before merging, so the result matches the editor
                    ' contents exactly instead of adding to them.
                    Me.PersistentData.Clear()
                    Me.PersistentData.MergeStructure(gHStructure2)
                    Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
                    If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
                        sender.CloseEntireMenuStructure()
                    End If

                    Me.ExpireSolution(True)

                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub

        ''' <summary>
        ''' Backing field for Hidden; the constructor sets it to False.
        ''' </summary>
        Private m_hidden As Boolean
#Region "IGH_PreviewObject"

        Public Property Hidden() As Boolean
            Get
                Return Me.m_hidden
            End Get
            Set(ByVal Value As Boolean)
                Me.m_hidden = Value
            End Set
        End Property

        ''' <summary>
        ''' Always reports it can preview, even when no item in the tree is drawable.
        ''' </summary>
        Public ReadOnly Property IsPreviewCapable() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Recomputed from the current data on every read; nothing is cached here.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As BoundingBox
            Get
                Return Me.Preview_ComputeClippingBox()
            End Get
        End Property

        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            Me.Preview_DrawMeshes(args)
        End Sub

        Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Me.Preview_DrawWires(args)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Never)>
        <Obsolete()>
        Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry

        End Sub

#End Region
#Region "BakeAwareData"

        ''' <summary>
        ''' True as soon as any single item supports baking; other items are skipped during bake.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable() As Boolean
            Get
                Return m_data.Any(Function(x) TypeOf x Is IGH_BakeAwareData)
            End Get
        End Property

        Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Without attributes, Nothing is passed on to the full overload.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' The bake helper is tied to the document that owns this parameter.
            Dim util As GH_BakeUtility = New GH_BakeUtility(OnPingDocument())
            util.BakeObjects(m_data, att, doc)
            ' Baked ids are appended to the caller's list, which is not cleared first.
            obj_ids.AddRange(util.BakedIds)
        End Sub

#End Region

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Fixed identifier for this parameter type; saved definitions refer to the type
                ' through it.
                Return New Guid("{8EC86459-BF01-4409-BAEE-174D0D2B13D0}")
            End Get
        End Property

        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean

            ' UseDegrees is written only for angle parameters; Read treats an absent value as
            ' False.
            If (Me.AngleParameter) Then
                writer.SetBoolean("UseDegrees", Me.UseDegrees)
            End If

            Dim flag As Boolean = MyBase.Write(writer)
            Return flag
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean

            ' UseDegrees is set before the base Read restores persistent data.
            If (reader.ItemExists("UseDegrees")) Then
                Me.UseDegrees = reader.GetBoolean("UseDegrees")
            Else
                Me.UseDegrees = False
            End If

            Dim flag As Boolean = MyBase.Read(reader)

            ' Persistent items are unwrapped after loading: a wrapper holding nothing becomes a
            ' null item, and a wrapper holding goo becomes that goo. Unlike GenericDataCleanup, no
            ' ToGoo conversion is tried, so other wrappers stay as they are.
            For i As Integer = 0 To Me.PersistentData.PathCount - 1
                Dim path As GH_Path = Me.PersistentData.Path(i)
                Dim list As List(Of IGH_Goo) = Me.PersistentData.Branches.Item(i)

                For j As Integer = 0 To list.Count - 1

                    If Not list.Item(j) Is Nothing Then
                        Dim ghObjectWrapper As GH_ObjectWrapper = TryCast(list.Item(j), GH_ObjectWrapper)

                        If Not ghObjectWrapper Is Nothing Then

                            If ghObjectWrapper.Value Is Nothing Then
                                list.Item(j) = Nothing
                            Else
                                Dim goo As IGH_Goo = TryCast(ghObjectWrapper.Value, IGH_Goo)
                                If Not goo Is Nothing Then
                                    list.Item(j) = goo
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            Return flag
        End Function
    End Class

    ''' <summary>
    ''' Autocomplete registrations for inputs, each keyed by a fixed identifier.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
    Public Class Param_OGLShader
        Inherits GH_PersistentParam(Of GH_Material)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Shader", "Shader", "Contains a collection of display materials", "Params", "Primitive"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Material
            Return New GH_Material()
        End Function

        ''' <summary>
        ''' Lists every render material of the active Rhino document as a submenu item. The parent
        ''' stays disabled when there is no document or no materials.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem("Set one material")
            menuItem.Enabled = False

            Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

            If doc Is Nothing Then
                Return menuItem
            End If

            For Each material As RenderMaterial In doc.RenderMaterials
                ' A material with no name gets an empty label plus any type suffix. For example,
                ' an unnamed metal material shows " (Metal)", and a metal material named Steel
                ' shows "Steel (Metal)".
                Dim text As String = If(material.Name, String.Empty)
                Dim id As Guid = material.Id
                If material.TypeId = RenderMaterial.GemMaterialGuid Then
                    text &= " (Gem)"
                ElseIf material.TypeId = RenderMaterial.GlassMaterialGuid Then
                    text &= " (Glass)"
                ElseIf material.TypeId = RenderMaterial.MetalMaterialGuid Then
                    text &= " (Metal)"
                ElseIf material.TypeId = RenderMaterial.PaintMaterialGuid Then
                    text &= " (Paint)"
                ElseIf material.TypeId = RenderMaterial.PictureMaterialGuid Then
                    text &= " (Picture)"
                ElseIf material.TypeId = RenderMaterial.PlasterMaterialGuid Then
                    text &= " (Plaster)"
                ElseIf material.TypeId = RenderMaterial.PlasticMaterialGuid Then
                    text &= " (Plastic)"
                End If

                Dim item As ToolStripItem = menuItem.DropDownItems.Add(text)
                AddHandler item.Click, AddressOf MaterialClick
                ' The material id is stored in the item's Tag, and MaterialClick reads it back
                ' from there.
                item.Tag = id

                Dim bmp As Bitmap = Nothing
                ' The icon is requested at 16 pixels scaled for the display. Scaling is switched
                ' off below, so the image is shown at that size.
                material.Icon(New Size(Global_Proc.UiAdjust(16), Global_Proc.UiAdjust(16)), bmp)
                If bmp IsNot Nothing Then
                    item.Image = bmp
                End If

                item.ImageScaling = ToolStripItemImageScaling.None
            Next

            menuItem.Enabled = menuItem.DropDownItems.Count > 0
            Return menuItem
        End Function

        ''' <summary>
        ''' Replaces all persistent data with one material made from the picked id, records undo
        ''' first, then expires the solution.
        ''' </summary>
        Private Sub MaterialClick(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As ToolStripItem = TryCast(sender, ToolStripItem)
            If item IsNot Nothing Then
                Dim id As Guid = CType(item.Tag, Guid)
                Dim goo As New GH_Material(id)

                RecordUndoEvent("Set material: " & item.Text)
                PersistentData.Clear()
                PersistentData.Append(goo)
                ExpireSolution(True)
            End If
        End Sub

        ''' <summary>
        ''' No interactive prompting exists for shaders; materials are set through the menu instead.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Material) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Material)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_OGLShader_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Shader"
            End Get
        End Property

        ''' <summary>
        ''' Empty overrides, so the standard set-one and set-multiple prompt items are not added to
        ''' the menu.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
        End Sub

        Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
        End Sub

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim help As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
            help.Title = "Shader parameter"
            help.Description = "Represents a collection of Shader (shading material) values. Shaders are used during real-time and render-time display of geometry. The Grasshopper shader is based on the Rhino basic material which supports a number of settings most of which can be viewed real-time in the viewport. <BR><BR>" + Environment.NewLine + "In addition, Grasshopper shaders can also reference RDK materials, which can contain procedural and bitmap textures and nested sub-shaders. Note however that all advanced RDK shaders are downgraded to Rhino basic materials during OpenGL drawing. If you do not have the RDK installed (or if you have an old version), the RDK menu option will be disabled. <BR> <BR>" + Environment.NewLine + Environment.NewLine + "Colour channels:" + Environment.NewLine + "<DL>" + Environment.NewLine + "<DT>Diffuse<dd>The Diffuse channel represents the basic colour. This channel is lighting dependent." + Environment.NewLine + "<DT>Emission<dd>The Emission channel colour is added to the Diffuse channel colour independent of lighting schemes. It can be used to make objects 'glow in the dark'." + Environment.NewLine + "<DT>Specular<dd>The Specular channel controls the colour of the highlight. Specular colour is blended with the light colour." + Environment.NewLine + "<DT>Ambient<dd>The Ambient channel is very similar to Emission, but it is not visible in OpenGL viewports." + Environment.NewLine + "<DT>Reflection<dd>The Reflection channel affects the colour of reflected objects. This channel has no visible effect on OpenGL viewports." + Environment.NewLine + "<DT>Transparent<dd>The Transparent channel affects the colour of refracted objects. This channel has no visible effect on OpenGL viewports." + Environment.NewLine + "</DL><BR>" + Environment.NewLine + "Value channels:" + Environment.NewLine + "<DL>" + Environment.NewLine + "<DT>IOR<dd>The IOR value of a shader represents the Index-Of-Refraction. This property has no visual effect on OpenGL viewports." + Environment.NewLine + "<DT>Name<dd>The Name value is an optional field which contains a human-friendly textual name for this shader." + Environment.NewLine + "<DT>Shine<dd>The Shine controls the size of the highlight. A low shine results in a crisp highlight and a high shine results in a smooth (and visually large) highlight. Zero results in no highlight." + Environment.NewLine + "<DT>Reflectivity<dd>Reflectivity controls the amount of reflection. This channel has no visible effect on OpenGL viewports." + Environment.NewLine + "<DT>Transparency<dd>Transparency controls how solid the object appears (inverse opacity)." + Environment.NewLine + "</DL><BR>" + Environment.NewLine + "Image channels:" + Environment.NewLine + "<DL>" + Environment.NewLine + "<DT>Texture<dd>When specified, the Texture channel overrides the Diffuse channel." + Environment.NewLine + "<DT>Bump<dd>The Bump channel permutates the normal vectors of a surface in order to give the illusion of relief." + Environment.NewLine + "<DT>Transparency<dd>When specified, the Transparency channel controls local opacity." + Environment.NewLine + "<DT>Emap<dd>When specified, the Emap channel mimics environmental reflection." + Environment.NewLine + "</DL>"
            help.ContactURI = "https://forum.example/"
            help.AddRemark("At this point it is not possible to set custom Texture channels on Grasshopper shaders.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            Return help.HtmlFormat()
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Fixed identifier for this parameter type in saved definitions.
                Return New Guid("{288CFE66-F3DC-4c9a-BB96-EF81F47FE724}")
            End Get
        End Property
    End Class
End Namespace
