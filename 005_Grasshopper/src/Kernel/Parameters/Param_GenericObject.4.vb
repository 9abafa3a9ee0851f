' A data parameter that accepts items of any type. Incoming items are copied from each source, and
' any GH_ObjectWrapper items are then unwrapped into specific goo types where possible. Users can
' also type single or multiple values into menu text editors; these are parsed as expressions into
' persistent data. The collected (volatile) data drives viewport preview and baking. For angle
' parameters only, a degrees/radians flag is shown in the menu, drawn as a state tag and stored in
' files.
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Components

Imports System.Windows.Forms
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Parameters
  Public Class Param_GenericObject
    Inherits GH_PersistentParam(Of IGH_Goo)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

#Region "Construction"
    Public Sub New()
      ' Preview is switched on by default because m_hidden is set to False here.
      MyBase.New(New GH_InstanceDescription("数据", "Data", "包含一组通用数据", "Params", "Primitive"))
      m_hidden = False
    End Sub
    Protected Overrides Function InstantiateT() As Kernel.Types.IGH_Goo
      ' New items are created as GH_ObjectWrapper, since any kind of object may have to be held.
      Return New GH_ObjectWrapper()
    End Function
#End Region

#Region "Conversions"
    ''' <summary>
    ''' The raw object is first converted to its RhinoCommon form and then wrapped by
    ''' GH_Convert.ToGoo. Whatever ToGoo produces is returned, including Nothing when it finds no
    ''' matching goo type.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.IGH_Goo
      data = GH_Convert.ToSafeRhinoCommonObject(data)
      Dim goo As IGH_Goo = GH_Convert.ToGoo(data)
      If (Not goo Is Nothing) Then Return goo

      Return Nothing
    End Function
#End Region

#Region "Collection"
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Old volatile data is cleared first, so a parameter without sources ends up empty rather
      ' than keeping stale items.
      Me.VolatileData.Clear()
      If (Me.SourceCount = 0) Then Return

      For Each source As IGH_Param In Me.Sources
        source.CollectData()

        ' Sources that have not reached the Collected or Computed phase contribute nothing, even
        ' after CollectData has been called on them.
        If (source.Phase <> Kernel.GH_SolutionPhase.Collected AndAlso source.Phase <> Kernel.GH_SolutionPhase.Computed) Then Continue For
        ' When the source's type is Param_GenericObject or one of its base types, its tree is
        ' merged as a whole. Otherwise items are copied branch by branch.
        If (source.GetType.IsAssignableFrom(GetType(Param_GenericObject))) Then
          m_data.MergeStructure(DirectCast(source.VolatileData, GH_Structure(Of IGH_Goo)))
        Else
          For ip As Integer = 0 To source.VolatileData.PathCount - 1
            Dim p As GH_Path = source.VolatileData.Paths(ip)
            Dim path As System.Collections.IList = source.VolatileData.Branch(ip)
            ' Empty source branches still create their path here, so the tree keeps the same
            ' branch layout as the source.
            If (path.Count = 0) Then
              m_data.EnsurePath(p)
            Else
              Dim goo_list As New List(Of IGH_Goo)(path.Count)
              ' Each item is cast to IGH_Goo. The list is pre-sized to the branch length, so
              ' appending it adds one item per source item.
              For Each item As Kernel.Types.IGH_Goo In path
                goo_list.Add(item)
              Next

              m_data.AppendRange(goo_list, p)
            End If
          Next
        End If
      Next

      ' Spare capacity is released after all sources have been merged.
      Me.m_data.TrimExcess()
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      GenericDataCleanup(Me.m_data)
    End Sub

    ''' <summary>
    ''' Every branch item is rewritten in place. Nothing items and items that are not wrappers are
    ''' skipped. A wrapper around Nothing becomes a Nothing entry, and a wrapper around existing goo
    ''' is replaced by that goo. Any other wrapped value goes through GH_Convert.ToGoo; for example,
    ''' a wrapped value that ToGoo can convert becomes that goo. If conversion returns Nothing, the
    ''' wrapper stays where it is.
    ''' </summary>
    Public Shared Sub GenericDataCleanup(ByVal data As GH_Structure(Of IGH_Goo))
      If (data Is Nothing) Then Return

      For i As Integer = 0 To data.PathCount - 1
        'Scan branches and clean all data items that may not be properly persisted
        For j As Integer = 0 To data.Branches(i).Count - 1
          Dim item As IGH_Goo = data.Branches(i)(j)

          'Try to unpack data if IGH_Goo item refers to a GH_ObjectWrapper.
          If (item Is Nothing) Then Continue For
          If (TypeOf (item) Is GH_ObjectWrapper) Then
            Dim wrapper As GH_ObjectWrapper = DirectCast(item, GH_ObjectWrapper)
            If (wrapper.Value Is Nothing) Then
              data.Branches(i)(j) = Nothing
            ElseIf (TypeOf (wrapper.Value) Is IGH_Goo) Then
              data.Branches(i)(j) = DirectCast(wrapper.Value, IGH_Goo)
            Else
              Dim goo As IGH_Goo = GH_Convert.ToGoo(wrapper.Value)
              If goo IsNot Nothing Then
                data.Branches(i)(j) = goo
              End If
            End If
          End If
        Next
      Next
    End Sub
#End Region

#Region "Component Properties"
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Generic Data"
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The parameter sits in the tertiary panel section and, through the dropdown flag, also in
        ' the dropdown.
        Return CType(GH_Exposure.tertiary Or GH_Exposure.dropdown, GH_Exposure)
      End Get
    End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
    End Get
  End Property
#End Region

#Region "HTML help"
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim help As New GH_HtmlFormatter(Me) With {
       .Title = "对象参数",
       .Description = "表示一组...好吧，真的。这个参数类型会愉快地吃你决定喂它的任何东西。因此，此参数的预览可能不完整，因为它可能无法识别一些在理想情况下能在视窗中显示的数据类型.",
       .ContactURI = "https://support.example/"
    }

    help.AddRemark(
       "这是唯一不重复输入数据的参数类型。若数据是一个原始类型，如双精度、整数、字串或其他结构或MarshalByRef类型，那么将自动生成一个副本，但是全部的类实例都将被简单地引用。只有在数据被转换回特定类型之后，才可以复制更多的数据。<BR>" & Environment.NewLine &
       "这对于操作对象参数内实际数据的电池来说只是一个问题。使用这个插件的标准库没有这样的电池.",
       GH_HtmlFormatterPalette.Red, GH_HtmlFormatterPalette.White)

    Return help.HtmlFormat()
  End Function
#End Region

#Region "Binding UI"
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The degrees toggle is only added for parameters flagged as angle parameters. Its checked
      ' state mirrors UseDegrees.
      If Not AngleParameter Then Return

      Dim mi = GH_DocumentObject.Menu_AppendItem(menu, "弧度(&D)", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees)
      GH_DocumentObject.Menu_MoveItem(mi, "简化(&Simplify)", "Graft", "Flatten", "Reverse")
    End Sub

    Private Sub Menu_DegreesClicked(sender As Object, e As EventArgs)
      ' The branch is chosen from the value of UseDegrees before the toggle. For example, when
      ' UseDegrees is True, "degrees" in the description becomes "radians" and the flag then flips
      ' to False. The undo record is taken before either change.
      If Me.UseDegrees Then
        Me.RecordUndoEvent("使用弧度")
        Me.Description = Me.Description.Replace("degrees", "radians")
      Else
        Me.RecordUndoEvent("使用度")
        Me.Description = Me.Description.Replace("radians", "degrees")
      End If

      Me.UseDegrees = Not Me.UseDegrees
      ' The solution is expired so downstream results are recomputed under the new unit setting.
      Me.ExpireSolution(True)
    End Sub

    Public Property AngleParameter As Boolean
    Public Property UseDegrees As Boolean

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim list = MyBase.StateTags
        ' The degrees tag appears only when both flags are set. For a non-angle parameter,
        ' UseDegrees has no visible effect here.
        If AngleParameter AndAlso UseDegrees Then
          list.Add(New GH_StateTag_Degrees)
        End If
        Return list
      End Get
    End Property

    ''' <summary>
    ''' Both prompt overrides return cancel, so no values can be picked interactively for generic
    ''' data.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_Goo)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As IGH_Goo) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str As String = String.Empty
      ' The text box is pre-filled only when exactly one persistent item exists and it is not
      ' Nothing. In every other case it starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim item As IGH_Goo = Me.PersistentData.FirstItem(False)
        If (Not item Is Nothing) Then str = item.ToString
      End If

      Dim item_str As New ToolStripMenuItem("设置数据项(&S)")
      GH_DocumentObject.Menu_AppendTextItem(item_str.DropDown, str, AddressOf Menu_SingleGenericValueKeyDown, AddressOf Menu_SingleGenericValueTextChanged, True, 200, True)
      Return item_str
    End Function
    Protected Sub Menu_SingleGenericValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)
      ' An empty text box is shown as valid. Otherwise the text turns red when ParseExpression
      ' returns Nothing or a variant of type none.
      If iText.Length = 0 Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      Dim [variant] As GH_Variant = GH_Convert.ParseExpression(iText, False)
      If ([variant] Is Nothing OrElse [variant].Type = GH_Variant.GH_VariantEnum.none) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      End If
    End Sub
    Protected Sub Menu_SingleGenericValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True

          ' Persistent data is cleared before parsing. Empty or unparsable text therefore leaves
          ' the parameter with no persistent data instead of the old value.
          Me.PersistentData.Clear()
          Dim str As String = sender.Text

          If str.Length > 0 Then
            Dim [variant] As GH_Variant = GH_Convert.ParseExpression(str, False)
            If Not [variant] Is Nothing AndAlso [variant].Type <> GH_Variant.GH_VariantEnum.none Then
              Me.PersistentData.Append([variant].ToGoo)
            End If
          End If

          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' The menu stays open after Enter unless Shift or Control alone is held, in which case
          ' the whole menu structure closes.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then
            sender.CloseEntireMenuStructure()
          End If

          Me.ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()

      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim gooEditor As New GH_MultilineGooEditor
      Dim strTree As New GH_Structure(Of GH_String)()

      ' The persistent tree is mirrored into a string tree with the same paths, and empty branches
      ' are kept through EnsurePath.
      For ip As Integer = 0 To Me.PersistentData.PathCount - 1
        Dim p As GH_Path = Me.PersistentData.Paths(ip)
        Dim path As List(Of IGH_Goo) = Me.PersistentData.Branches(ip)
        strTree.EnsurePath(p)

        If path Is Nothing Then Continue For
        For Each item As Kernel.Types.IGH_Goo In path
          If item Is Nothing Then
            strTree.Append(Nothing, p)
          ElseIf TypeOf item Is GH_String Then
            ' String items are shown wrapped in double quotes; for example, the value abc appears
            ' as "abc".
            strTree.Append(New GH_String(String.Format("""{0}""", DirectCast(item, Types.GH_String).Value)), p)
          Else
            Dim ghp As IGH_GooProxy = item.EmitProxy
            ' Items without a parsable proxy appear as Nothing entries, so the editor cannot show
            ' them as text.
            If ghp Is Nothing OrElse Not ghp.IsParsable Then
              strTree.Append(Nothing, p)
            Else
              strTree.Append(New GH_String(ghp.FormatInstance), p)
            End If
          End If
        Next
      Next

      gooEditor.SetDataTree(strTree)

      Dim item_str As New ToolStripMenuItem("设置多个数据项(&S)")
      GH_DocumentObject.Menu_AppendCustomItem(item_str.DropDown, gooEditor, AddressOf Menu_MultiValueKeyDown)
      Return item_str
    End Function
    Protected Sub Menu_MultiValueKeyDown(ByVal sender As GH_MenuCustomControl, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim editor As GH_MultilineGooEditor = TryCast(sender.Control, GH_MultilineGooEditor)
          If (editor Is Nothing) Then Return

          ' The undo record is taken before any change so that the previous persistent data can be
          ' restored.
          Me.RecordPersistentDataEvent("设置多个数据项(&S)")

          Dim strData As GH_Structure(Of GH_String) = editor.GetDataTree(Of GH_String)()
          Dim data As New GH_Structure(Of IGH_Goo)

          ' The new tree is built completely before the existing persistent data is touched.
          For ip As Integer = 0 To strData.PathCount - 1
            Dim p As GH_Path = strData.Paths(ip)
            Dim strPath As List(Of GH_String) = strData.Branches(ip)
            data.EnsurePath(p)

            For iv As Integer = 0 To strPath.Count - 1
              If strPath(iv) Is Nothing Then
                data.Append(Nothing, p)
              Else
                Dim strPiece As String = strPath(iv).Value
                ' Nothing or empty strings become Nothing entries. This keeps item positions
                ' inside a branch aligned with the editor's rows.
                If strPiece Is Nothing OrElse strPiece.Length = 0 Then
                  data.Append(Nothing, p)
                Else
                  Dim [variant] As GH_Variant = GH_Convert.ParseExpression(strPiece, False)
                  ' Text that does not parse as an expression is kept literally as a GH_String
                  ' instead of being dropped.
                  If [variant] Is Nothing OrElse [variant].Type = GH_Variant.GH_VariantEnum.none Then
                    data.Append(New GH_String(strPiece), p)
                  Else
                    data.Append([variant].ToGoo, p)
                  End If
                End If
              End If
            Next
          Next

          Me.PersistentData.Clear()
          Me.PersistentData.MergeStructure(data)
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' As with the single-value editor, only Shift or Control alone closes the menu after
          ' committing.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then
            sender.CloseEntireMenuStructure()
          End If

          Me.ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()

      End Select
    End Sub
#End Region

#Region "IGH_PreviewObject implementation"
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Clipping box and drawing are delegated to the base preview helpers, which work from this
    ''' parameter's data.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
    ''' <summary>
    ''' This is an empty member that only satisfies the render-aware interface.
    ''' </summary>
    <Obsolete, System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region "IGH_BakeAwareObject implementation"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking depends on the collected volatile data, not on persistent data alone.
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' This overload passes Nothing attributes on to the full overload.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Me.BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The bake utility is created with the owning document returned by OnPingDocument. Its baked
      ' ids are appended to the caller's list, not substituted for it.
      Dim bake As New GH_BakeUtility(Me.OnPingDocument)
      bake.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region

#Region "Sticky"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' This fixed id identifies the parameter type when documents are saved and loaded.
        Return New System.Guid("{8EC86459-BF01-4409-BAEE-174D0D2B13D0}")
      End Get
    End Property
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The degrees flag is only written for angle parameters. Base data is written afterwards in
      ' either case.
      If AngleParameter Then
        writer.SetBoolean("UseDegrees", Me.UseDegrees)
      End If
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Files without the key load with UseDegrees set to False.
      If reader.ItemExists("UseDegrees") Then
        Me.UseDegrees = reader.GetBoolean("UseDegrees")
      Else
        Me.UseDegrees = False
      End If

      Dim result As Boolean = MyBase.Read(reader)

      ' After the base read, wrapped persistent items are unwrapped in place. A wrapper around
      ' Nothing becomes Nothing, and a wrapper around goo becomes that goo. Other wrapped values
      ' are left wrapped, since unlike GenericDataCleanup no ToGoo conversion is attempted here.
      For ip As Integer = 0 To Me.PersistentData.PathCount - 1
        Dim p As GH_Path = Me.PersistentData.Paths(ip)
        Dim path As List(Of IGH_Goo) = Me.PersistentData.Branches(ip)

        For iv As Integer = 0 To path.Count - 1
          If path(iv) Is Nothing Then Continue For

          Dim wrapper As GH_ObjectWrapper = TryCast(path(iv), GH_ObjectWrapper)
          If wrapper Is Nothing Then Continue For

          If wrapper.Value Is Nothing Then
            path(iv) = Nothing
          Else
            Dim goo As IGH_Goo = TryCast(wrapper.Value, IGH_Goo)

            If goo IsNot Nothing Then
              path(iv) = goo
            End If
          End If
        Next
      Next

      Return result
    End Function
#End Region

  End Class
End Namespace
