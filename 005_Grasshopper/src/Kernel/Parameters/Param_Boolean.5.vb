' Defines the parameter that holds True/False values, with an Invert mode that flips every
' collected value. Values come from Boolean casting, from a command-line option prompt, or from
' the context menu, which replaces the persistent data with a single value. The Invert flag is
' toggled from the menu and shown as a state tag. It is applied in OnVolatileDataCollected after
' data has been gathered. RemoveEffects clears it, and it is written to the archive only while it
' is set.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI

Imports Rhino.Input
Imports Rhino.Input.Custom

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Boolean
    Inherits GH_PersistentParam(Of GH_Boolean)

#Region "Constructor"

    ''' <summary>
    ''' Create a new instance
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("布尔", "Bool", "包含一组布尔值", "Params", "Primitive"))
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Function InstantiateT() As GH_Boolean
      Return New GH_Boolean()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_Boolean
      ' Only a real Boolean is wrapped directly. Other input types return Nothing here.
      If (TypeOf (data) Is Boolean) Then
        Return New GH_Boolean(CBool(data))
      End If

      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Boolean) As GH_GetterResult
      ' Single-value prompting always cancels. Values are entered through the plural prompt or the
      ' context menu.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Shows one GetOption per value and rebuilds the prompt on each pass. The True or False
    ''' options append a value, Enter finishes, and any other result cancels. For example, picking
    ''' True, then False, then pressing Enter at the third prompt returns success with two values.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of Types.GH_Boolean)) As GH_GetterResult

      value = New List(Of GH_Boolean)()
      Dim index As Integer = 0

      ' The loop ends only through one of the Return statements inside the Select.
      While True

        Dim go As New GetOption()
        go.AcceptNothing(True)

        ' index counts the prompts shown, not the values stored. It still advances when a picked
        ' option matches neither name.
        index += 1
        If (index = 1) Then
          go.SetCommandPrompt("指定第一个布尔值。")
        ElseIf (index = 2) Then
          go.SetCommandPrompt("指定第二个布尔值或按回车键接受。")
        ElseIf (index = 3) Then
          go.SetCommandPrompt("指定第三个布尔值或按回车键接受。")
        ElseIf (index = 4) Then
          go.SetCommandPrompt("指定第四布尔....噢，现在你明白了。")
        Else
          ' From the fifth prompt onward the count is inserted into the text, so index 7 shows #7.
          go.SetCommandPrompt(String.Format("指定第#{0}个布尔值或按回车键接受。", index))
        End If

        go.AddOption("True")
        go.AddOption("False")

        Select Case go.Get()
          Case GetResult.Option
            Select Case go.Option().EnglishName
              Case "True"
                value.Add(New GH_Boolean(True))
              Case "False"
                value.Add(New GH_Boolean(False))
            End Select
          Case GetResult.Nothing
            ' Pressing Enter at the very first prompt, before anything was chosen, cancels instead
            ' of returning an empty success.
            If (index = 1) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While
    End Function

#End Region

#Region " Additional Control "

    ''' <summary>
    ''' When True, every collected value is negated after collection. It starts False.
    ''' </summary>
    Private m_invert As Boolean = False
    Public Property Invert() As Boolean
      Get
        Return m_invert
      End Get
      Set(ByVal v As Boolean)
        m_invert = v
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' Adds the invert tag to the base tags so the mode is visible on the parameter.
        Dim tags As GH_StateTagList = MyBase.StateTags
        If (m_invert) Then tags.Add(New GH_StateTag_Invert())
        Return tags
      End Get
    End Property

#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Boolean_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New HTML.GH_HtmlFormatter(Me)
      html.Title = "布尔（Boolean）参数"
      html.Description = "表示一组布尔（True / False）值。布尔参数能够存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
      html.ContactURI = "help@params.example"
      html.AddRemark("使用参数菜单中的""反相""选项，通过此参数的布尔值可以获得即时反转。", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("布尔参数接受多种格式的数据。当面对数字数据（整数型和浮点型）等于零的值都将转换为False时，非零值将变为True。任何其他数据类型都转换为文本表示，然后通过系统标准布尔解析器例程进行输入。<BR> " & Environment.NewLine & "若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' Output parameters get only the base menu items, without the Invert toggle.
      If (Kind = GH_ParamKind.output) Then Return

      Dim item As System.Windows.Forms.ToolStripMenuItem

      ' The last argument carries the current Invert state as the item's checkmark.
      item = GH_DocumentObject.Menu_AppendItem(menu, "反相(&I)", AddressOf Menu_InvertClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Me.Invert)

      GH_DocumentObject.Menu_MoveItem(item, "简化(&Simplify)", "升枝(&Graft)", "摊平(&Flatten)", "倒转(&Reverse)")
    End Sub

    ''' <summary>
    ''' Handles the Click event of the Invert menu item.
    ''' </summary>
    Protected Sub Menu_InvertClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
      ' Undo is recorded before the flag flips, so undoing restores the previous state.
      Me.RecordUndoEvent("反相")

      Invert = Not Invert

      ' For an output parameter, the owning object is expired as well before the solution is
      ' recomputed.
      If (Kind = GH_ParamKind.output) Then ExpireOwner()
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Builds a custom single value menu item.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim menu_item As New System.Windows.Forms.ToolStripMenuItem("设置" & Me.TypeName & "(&S)")

      ' With exactly one persistent value, the entry matching it is checked. With zero or several
      ' values, neither entry is checked.
      If (Me.PersistentDataCount = 1) Then
        GH_DocumentObject.Menu_AppendItem(menu_item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, Not Me.PersistentData.DataItem(0).Value)
        GH_DocumentObject.Menu_AppendItem(menu_item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, (Me.PersistentData.DataItem(0).Value))
      Else
        GH_DocumentObject.Menu_AppendItem(menu_item.DropDown, "False", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
        GH_DocumentObject.Menu_AppendItem(menu_item.DropDown, "True", AddressOf Menu_SingleBooleanValueMouseClick, True, False)
      End If

      Return menu_item
    End Function

    Protected Sub Menu_SingleBooleanValueMouseClick(ByVal sender As Object, ByVal e As EventArgs)
      Dim menu_item As System.Windows.Forms.ToolStripMenuItem = CType(sender, System.Windows.Forms.ToolStripMenuItem)
      ' The undo record is taken before the persistent data is replaced.
      RecordPersistentDataEvent("设置布尔")

      ' Dispatches on the item text, so it must match the labels built in
      ' Menu_CustomSingleValueItem exactly. Either choice replaces all persistent data with one
      ' value.
      Select Case menu_item.Text
        Case "False"
          Me.PersistentData.Clear()
          Me.PersistentData.Append(New GH_Boolean(False))
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          Exit Select
        Case "True"
          Me.PersistentData.Clear()
          Me.PersistentData.Append(New GH_Boolean(True))
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          Exit Select
      End Select

      ' Runs on every click, even when the text matched neither case.
      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' Several values are edited as multiline text.
      Return Menu_CreateMultilineTextEditItem()
    End Function

    Protected Overrides Sub OnVolatileDataCollected()

      ' Does nothing unless Invert is on.
      If (Not (Me.Invert)) Then Return

      ' Walks every branch of the collected tree. Each non-null item is replaced by a new, negated
      ' GH_Boolean and nulls stay in place, so {True, null, False} becomes {False, null, True}.
      For Each dataPath As List(Of GH_Boolean) In m_data.Branches
        For i As Integer = 0 To dataPath.Count - 1
          If (dataPath(i) Is Nothing) Then Continue For

          dataPath(i) = New GH_Boolean(Not (dataPath(i).Value))
        Next
      Next
    End Sub

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' Invert is cleared together with the base class's effects.
      m_invert = False
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{CB95DB89-6165-43b6-9C41-5702BC5BF137}")
      End Get
    End Property

#Region " IO "

    ''' <summary>
    ''' Writes this object into an archive.
    ''' </summary>
    ''' <param name="writer">Data target.</param>
    ''' <returns>The result of the base class write.</returns>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Dim rc As Boolean = MyBase.Write(writer)

      ' The key is written only when Invert is on. Read treats its absence as False.
      If (m_invert) Then
        writer.SetBoolean("InvertBooleans", m_invert)
      End If

      Return rc
    End Function

    ''' <summary>
    ''' Reads this object from an archive.
    ''' </summary>
    ''' <param name="reader">Data source.</param>
    ''' <returns>The result of the base class read.</returns>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)

      ' Reset first, so an archive with neither key yields no inversion.
      m_invert = False
      ' Both keys are tried in order. When both are present, the value read under InvertBooleans
      ' is the one that remains.
      reader.TryGetBoolean("NegateStream", m_invert)
      reader.TryGetBoolean("InvertBooleans", m_invert)

      Return rc
    End Function

#End Region

  End Class
End Namespace
