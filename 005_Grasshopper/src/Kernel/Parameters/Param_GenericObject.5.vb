' Holds data of any type and fills its tree from its sources. A source of this class, or of a type
' this class derives from, has its tree merged as is; every other source has each branch copied
' path by path. Object wrappers in the result are then replaced by the goo they hold, before
' referenced data is loaded. Context menus parse typed expressions into persistent data. Preview
' and baking hand off to base helpers and GH_BakeUtility. Write and Read store the degrees flag,
' and Read unwraps wrappers in the restored persistent data.
Imports Special = System.Environment.SpecialFolder
Imports System.ComponentModel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>Component Param for all types that did not have a specific parameter</summary>
  Partial Public Class Param_GenericObject
    Inherits GH_PersistentParam(Of IGH_Goo)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject


    Public Sub New()
      ' Preview is on by default, since Hidden reads m_hidden.
      MyBase.New(New GH_InstanceDescription("Data", "Data", "Contains a collection of generic data", "Params", "Primitive"))
      m_hidden = False

    End Sub
    ''' <summary>
    ''' The default instance is an empty GH_ObjectWrapper, so any value can sit in this parameter
    ''' without a specific goo type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_Goo
      Return New GH_ObjectWrapper()
    End Function
    ''' <summary>
    ''' The value is first made RhinoCommon-safe and only then wrapped, so GH_Convert.ToGoo sees the
    ''' converted object.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As IGH_Goo
      data = GH_Convert.ToSafeRhinoCommonObject(data)
      Return GH_Convert.ToGoo(data)
    End Function

    ''' <summary>
    ''' Rebuilds the volatile tree from scratch on each call, so nothing from a previous solution
    ''' survives.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      VolatileData.Clear()

      ' With no sources the tree stays empty; persistent data is not handled here.
      If SourceCount = 0 Then Return

      ' Each source collects its own data first. Only sources whose phase is then Collected or
      ' Computed contribute; any other phase is skipped.
      For Each source As IGH_Param In Sources
        source.CollectData()
        If source.Phase <> GH_SolutionPhase.Collected Then
          If source.Phase <> GH_SolutionPhase.Computed Then
            Continue For
          End If
        End If

        ' The check passes when the source's runtime type is Param_GenericObject or one of its
        ' base types, so its tree is already GH_Structure(Of IGH_Goo) and is merged whole. A
        ' subclass of Param_GenericObject fails the check and takes the copying path below.
        If source.[GetType]().IsAssignableFrom(GetType(Param_GenericObject)) Then
          m_data.MergeStructure(DirectCast(source.VolatileData, GH_Structure(Of IGH_Goo)))
        Else
          For i As Integer = 0 To source.VolatileData.PathCount - 1
            Dim path As GH_Path = source.VolatileData.Paths(i)
            Dim branch As IList = source.VolatileData.Branch(i)

            ' An empty branch still gets its path, so the source's tree layout is kept even where
            ' it has no items.
            If branch.Count = 0 Then
              m_data.EnsurePath(path)
            Else
              Dim gooList As New List(Of IGH_Goo)(branch.Count)
              ' Each item is read as IGH_Goo, and the whole branch is appended at once under the
              ' same path.
              For Each obj As IGH_Goo In branch
                gooList.Add(obj)
              Next
              m_data.AppendRange(gooList, path)
            End If
          Next i
        End If
      Next source

      ' Trimmed once, after every source has been appended.
      m_data.TrimExcess()
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      ' Wrappers are unwrapped first, so LoadVolatileReferencedData and the base handler both see
      ' the unwrapped goo.
      GenericDataCleanup(m_data)
      LoadVolatileReferencedData()
      MyBase.OnVolatileDataCollected()
    End Sub

    ''' <summary>
    ''' Works in place and never adds or removes items or paths. Items that are not GH_ObjectWrapper
    ''' are left alone. A wrapper with a null value becomes a null item, and one holding goo is
    ''' replaced by that goo. Otherwise the wrapped value goes to GH_Convert.ToGoo, and the wrapper stays as
    ''' it is when that returns Nothing.
    ''' </summary>
    Public Shared Sub GenericDataCleanup(ByVal data As GH_Structure(Of IGH_Goo))
      If data Is Nothing Then
        Return
      End If

      For i As Integer = 0 To data.PathCount - 1
        For j As Integer = 0 To data.Branches(i).Count - 1
          Dim goo As IGH_Goo = data.Branches(i)(j)
          If goo Is Nothing OrElse Not (TypeOf goo Is GH_ObjectWrapper) Then
            Continue For
          End If

          Dim wrapper As GH_ObjectWrapper = DirectCast(goo, GH_ObjectWrapper)
          If wrapper.Value Is Nothing Then
            data.Branches(i)(j) = Nothing
          ElseIf TypeOf wrapper.Value Is IGH_Goo Then
            data.Branches(i)(j) = DirectCast(wrapper.Value, IGH_Goo)
          Else
            ' A Nothing result means no conversion was found, so the wrapper is kept and its value
            ' is not lost.
            Dim cast As IGH_Goo = GH_Convert.ToGoo(wrapper.Value)
            If cast IsNot Nothing Then
              data.Branches(i)(j) = cast
            End If
          End If


        Next j

      Next i

    End Sub

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Generic Data"
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Both flags are combined: the tertiary section, shown in a dropdown.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As New GH_HtmlFormatter(Me) With {.Title = "Object parameter", .Description = "Represents a collection of... well, anything really. This parameter type will happily eat whatever you decide to feed it. As a result, the preview of this parameter may be incomplete as it might fail to recognize some data types that could -under ideal circumstances- have been displayed in the viewport.", .ContactURI = "https://forum.example/"}

      help.AddRemark("This is the only parameter type that does not duplicate its input data. If the data is a primitive type such as Double, Integer, String or any other Structure or MarshalByRef type, a copy will be made automatically, but all class instances will simply be referenced. Only after the data has been converted back into specific types can copies once more be made. <BR>" & System.Environment.NewLine & "This is only really a problem with components that operate on the actual data of Object parameters. The standard library that ships with this plugin has no such components.", GH_HtmlFormatterPalette.Red, GH_HtmlFormatterPalette.White)

      Return help.HtmlFormat()
    End Function

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The Degrees item is added only for angle parameters, and its checked state mirrors
      ' UseDegrees. It is then passed to Menu_MoveItem with the names of the tree-mapping items.
      If AngleParameter Then
        Menu_MoveItem(Menu_AppendItem(menu, "Degrees", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, UseDegrees), {"Simplify", "Graft", "Flatten", "Reverse"})
      End If
    End Sub
    ''' <summary>
    ''' The undo event is recorded before any change, so undo restores the earlier unit. The
    ''' description swaps the word "degrees" for "radians" or back, and is left unchanged if it
    ''' lacks that word. Expiring the solution recomputes with the new unit.
    ''' </summary>
    Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)
      If UseDegrees Then
        RecordUndoEvent("Use Radians")
        Description = Description.Replace("degrees", "radians")
      Else
        RecordUndoEvent("Use Degrees")
        Description = Description.Replace("radians", "degrees")
      End If

      UseDegrees = Not (UseDegrees)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Only Write checks this flag. It is not stored, so whoever creates the parameter must set it
    ''' again after loading.
    ''' </summary>
    Public Property AngleParameter As Boolean
      Get
        Return _AngleParameter
      End Get
      Set(ByVal value As Boolean)
        _AngleParameter = value
      End Set
    End Property
    Public Property UseDegrees As Boolean
      Get
        Return _UseDegrees
      End Get
      Set(ByVal value As Boolean)
        _UseDegrees = value
      End Set
    End Property

    ''' <summary>
    ''' The degrees tag is added only when this is an angle parameter and degrees are on.
    ''' </summary>
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim list As GH_StateTagList = MyBase.StateTags

        ' Add degree state tag
        If AngleParameter AndAlso UseDegrees Then
          Dim drivenByGrid As New GH_StateTag_Degrees
          list.Add(drivenByGrid)
        End If

        Return list
      End Get
    End Property

    ''' <summary>
    ''' Both prompts cancel at once, so no data can be picked in the viewport; values can only be
    ''' typed through the menus below.
    ''' </summary>
    Protected Overloads Overrides Function Prompt_Plural(ByRef values As List(Of IGH_Goo)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overloads Overrides Function Prompt_Singular(ByRef value As IGH_Goo) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The text box is pre-filled with the ToString of the sole persistent item when there is
    ''' exactly one. With zero items, several items or a null first item, it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str As String = String.Empty
      If (MyBase.PersistentDataCount = 1) Then
        Dim first As IGH_Goo = MyBase.PersistentData.FirstItem(False)
        If (first IsNot Nothing) Then
          str = first.ToString
        End If
      End If

      Dim root As New ToolStripMenuItem("Set Data Item")
      Menu_AppendTextItem(root.DropDown, str, AddressOf Me.Menu_SingleGenericValueKeyDown, AddressOf Me.Menu_SingleGenericValueTextChanged, True, 200, True)
      Return root
    End Function
    ''' <summary>
    ''' Gives live feedback as the user types. Empty text counts as valid because pressing Enter on
    ''' it just clears the data. Other text turns red when ParseExpression gives Nothing or an unset
    ''' variant.
    ''' </summary>
    Protected Sub Menu_SingleGenericValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)
      If (iText.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      Dim value As GH_Variant = GH_Convert.ParseExpression(iText, False)
      If (((value IsNot Nothing) AndAlso (value.Type <> GH_VariantType.unset))) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub
    ''' <summary>
    ''' Enter always clears persistent data first. Empty or unparsable text therefore leaves it
    ''' empty, and a valid expression becomes its one item. Holding exactly Ctrl or exactly Shift
    ''' closes the whole menu; otherwise it stays open for more edits. Either way the solution is
    ''' expired.
    ''' </summary>
    Protected Sub Menu_SingleGenericValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Return
          e.Handled = True

          MyBase.PersistentData.Clear()

          Dim str As String = sender.Text
          If (str.Length > 0) Then
            Dim value As GH_Variant = GH_Convert.ParseExpression(str, False)
            If (value IsNot Nothing) AndAlso (value.Type <> GH_VariantType.unset) Then
              MyBase.PersistentData.Append(value.ToGoo)
            End If
          End If

          MyBase.OnObjectChanged(GH_ObjectEventType.PersistentData)
          If (((Control.ModifierKeys = Keys.Control) OrElse (Control.ModifierKeys = Keys.Shift))) Then
            sender.CloseEntireMenuStructure()
          End If

          Me.ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()

      End Select
    End Sub

    ''' <summary>
    ''' Builds a string tree that mirrors the persistent data path by path for the editor. A null
    ''' item, or an item without a parsable proxy, becomes a null entry. A GH_String is wrapped in
    ''' double quotes, so abc shows as "abc". Any other item shows its proxy's FormatInstance text.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim editor As New GH_MultilineGooEditor
      Dim tree As New GH_Structure(Of GH_String)
      For k As Integer = 0 To PersistentData.PathCount - 1
        Dim path As GH_Path = PersistentData.Paths(k)
        Dim branch As List(Of IGH_Goo) = PersistentData.Branches(k)
        ' The path is ensured before appending, so empty branches still appear in the editor.
        tree.EnsurePath(path)
        If (branch IsNot Nothing) Then
          For Each goo As IGH_Goo In branch
            If goo Is Nothing Then
              tree.Append(Nothing, path)
            ElseIf ((TypeOf goo Is GH_String)) Then
              tree.Append(New GH_String(String.Format("""{0}""", DirectCast(goo, GH_String).Value)), path)
            Else
              Dim key As IGH_GooProxy = goo.EmitProxy
              If ((key Is Nothing) OrElse Not key.IsParsable) Then
                tree.Append(Nothing, path)
              Else
                tree.Append(New GH_String(key.FormatInstance), path)
              End If
            End If
          Next
        End If
      Next
      editor.SetDataTree(tree)

      Dim root As New ToolStripMenuItem("Set Multiple Data Items")
      root.Text &= "…"
      ' The editor is filled when the menu is built, but it is only shown in a new dropdown on
      ' click. Focusing the text box is queued with BeginInvoke from the Opened handler, so it
      ' runs after the dropdown has appeared.
      AddHandler root.Click, Sub()
                               Dim d = New ToolStripDropDown
                               GH_DocumentObject.Menu_AppendCustomItem(d, editor, AddressOf Menu_MultiValueKeyDown)
                               Dim t As EventHandler = Sub()
                                                         editor.BeginInvoke(Sub() editor.DataBox.Focus())
                                                       End Sub
                               AddHandler d.Opened, t
                               d.Show()
                             End Sub

      Return root
    End Function
    ''' <summary>
    ''' On Enter the whole persistent tree is replaced by the edited one, after an undo record. Each
    ''' line is converted on its own terms. A null or empty entry becomes a null item, keeping item
    ''' positions. Text that does not parse stays as a GH_String. Parsed text becomes the variant's
    ''' goo.
    ''' </summary>
    Protected Sub Menu_MultiValueKeyDown(ByVal sender As GH_MenuCustomControl, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Return
          Dim customui As GH_MultilineGooEditor = TryCast(sender.Control, GH_MultilineGooEditor)
          If customui IsNot Nothing Then

            RecordPersistentDataEvent("Set Multiple Data Items")
            Dim tree As GH_Structure(Of GH_String) = customui.GetDataTree(Of GH_String)()

            Dim rec0 As New GH_Structure(Of IGH_Goo)
            For k As Integer = 0 To tree.PathCount - 1
              Dim path As GH_Path = tree.Paths(k)
              Dim list2 As List(Of GH_String) = tree.Branches(k)
              rec0.EnsurePath(path)
              For i As Integer = 0 To list2.Count - 1
                If (list2(i) Is Nothing) Then
                  rec0.Append(Nothing, path)
                Else
                  Dim expression As String = list2(i).Value
                  If ((expression Is Nothing) OrElse (expression.Length = 0)) Then
                    rec0.Append(Nothing, path)
                  Else
                    Dim value As GH_Variant = GH_Convert.ParseExpression(expression, False)
                    If (((value Is Nothing) OrElse (value.Type = GH_VariantType.unset))) Then
                      rec0.Append(New GH_String(expression), path)
                    Else
                      rec0.Append(value.ToGoo, path)
                    End If
                  End If
                End If
              Next
            Next
            ' Clearing before the merge means paths removed in the editor do not survive.
            MyBase.PersistentData.Clear()
            MyBase.PersistentData.MergeStructure(rec0)
            MyBase.OnObjectChanged(GH_ObjectEventType.PersistentData)

            ' As in the single-value editor, holding exactly Ctrl or exactly Shift also closes the
            ' menu.
            If (((Control.ModifierKeys = Keys.Control) OrElse (Control.ModifierKeys = Keys.Shift))) Then
              sender.CloseEntireMenuStructure()
            End If

            Me.ExpireSolution(True)
          End If
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

#Region "IGH_PreviewObject"
    Public Overloads Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal Value As Boolean)
        m_hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' The box, like both draw calls below, comes from the base preview helpers working on this
    ''' parameter's data.
    ''' </summary>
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

    ''' <summary>
    ''' Kept only to satisfy IGH_RenderAwareObject; it adds no geometry.
    ''' </summary>
    <Obsolete, EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry

    End Sub

#End Region

#Region "Param_Geometry Baking"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True when at least one volatile item implements IGH_BakeAwareData; an empty tree gives
        ' False.
        Return m_data.Any(Function(x) TypeOf x Is IGH_BakeAwareData)
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Bakes with no explicit attributes by passing Nothing.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' The utility gets the owning document from OnPingDocument. The new object ids are appended to
    ''' obj_ids, and anything already in that list stays.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid))
      Dim util = New GH_BakeUtility(OnPingDocument())
      util.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(util.BakedIds)
    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A fixed GUID that identifies this parameter type.
        Return New Guid("{8EC86459-BF01-4409-BAEE-174D0D2B13D0}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The degrees flag is written only for angle parameters, before the base data.
      If AngleParameter Then writer.SetBoolean("UseDegrees", UseDegrees)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' A file without the flag resets UseDegrees to False rather than keeping the current value.
      If reader.ItemExists("UseDegrees") Then
        UseDegrees = reader.GetBoolean("UseDegrees")
      Else
        UseDegrees = False
      End If
      ' After the base read, wrappers in persistent data are unwrapped like in GenericDataCleanup,
      ' but without calling GH_Convert.ToGoo. A wrapper holding a non-goo value therefore stays
      ' wrapped, a null-valued wrapper becomes a null item, and paths and counts are unchanged.
      Dim state As Boolean = MyBase.Read(reader)
      For h As Integer = 0 To MyBase.PersistentData.PathCount - 1
        Dim path As GH_Path = MyBase.PersistentData.Paths(h)
        Dim list As List(Of IGH_Goo) = MyBase.PersistentData.Branches(h)
        Dim i As Integer
        For i = 0 To list.Count - 1
          If (list(i) IsNot Nothing) Then
            Dim Wrapper As GH_ObjectWrapper = TryCast(list(i), GH_ObjectWrapper)
            If (Wrapper IsNot Nothing) Then
              If (Wrapper.Value Is Nothing) Then
                list(i) = Nothing
              Else
                Dim Cast As IGH_Goo = TryCast(Wrapper.Value, IGH_Goo)
                If (Cast IsNot Nothing) Then
                  list(i) = Cast
                End If
              End If
            End If
          End If
        Next
      Next
      ' The base read result is returned as is; the unwrapping pass cannot change it.
      Return state
    End Function
  End Class

End Namespace
