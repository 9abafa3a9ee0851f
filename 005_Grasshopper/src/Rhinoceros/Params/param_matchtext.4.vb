' A persistent text parameter that holds a pattern string together with a comparison mode and a
' negation flag, and tests other strings against it through MatchText. The mode and flag are
' changed by context-menu handlers, shown as canvas state tags, saved and loaded by Write and
' Read, and reset by RemoveEffects. Each handler records an undo event before it changes state and
' then expires the solution so that results are recomputed. Getter prompts are cancelled, so
' values are entered only through the menu text boxes.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports System.Globalization
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_MatchText
    Inherits GH_PersistentParam(Of GH_String)

#Region "Methods"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Match Text", "Match Text",
                                            "Specialized parameter to compare string input against different comparison engines",
                                            "Params", "Model"))
      ' New instances start in Wildcards mode, even though Read, Write and RemoveEffects all treat
      ' Equals as the default.
      MatchingMode = GH_PatternMatching.MatchingMode.Wildcards

    End Sub
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{d0abb9f4-6c6b-47d3-993b-58507ed13071}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

    ''' <summary>
    ''' Only a System.String is wrapped directly; any other input type gets Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_String
      If TypeOf data Is String Then
        Return New GH_String(CStr(data))
      Else
        Return Nothing
      End If
    End Function
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    ''' <summary>
    ''' Both fields are reset before reading, so a file that lacks a key loads the default value
    ''' rather than keeping the current one.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      'Read matching mode, default to equals.
      MatchingMode = GH_PatternMatching.MatchingMode.Equals
      ' Assigning Nothing to a Byte gives 0, which stays in place when the key is absent.
      Dim intMode As Byte = Nothing
      If reader.TryGetByte("ComparisonMode", intMode) Then
        ' The stored byte is cast straight back to the enum, mirroring the CByte conversion in
        ' Write.
        MatchingMode = CType(intMode, GH_PatternMatching.MatchingMode)
      End If
      'Read negation, default to false.
      Negate = False
      ' Negate is passed ByRef as a property, so VB copies the value written by the reader back
      ' into the property after the call.
      reader.TryGetBoolean("Negate", Negate)

      Return MyBase.Read(reader)
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      'Write matching mode if not default.
      If Not (MatchingMode = GH_PatternMatching.MatchingMode.Equals) Then
        writer.SetByte("ComparisonMode", CByte(MatchingMode))
      End If
      'Write negation if not default.
      If Negate Then
        writer.SetBoolean("Negate", Negate)
      End If

      Return MyBase.Write(writer)
    End Function
#End Region

#Region "Properties"

    Private _Negate As Boolean
    Public Property Negate As Boolean
      Get
        Return _Negate
      End Get
      Set(ByVal value As Boolean)
        _Negate = value
      End Set
    End Property

    Private _MatchingMode As GH_PatternMatching.MatchingMode
    Public Property MatchingMode As GH_PatternMatching.MatchingMode
      Get
        Return _MatchingMode
      End Get
      Set(ByVal value As GH_PatternMatching.MatchingMode)
        _MatchingMode = value
      End Set
    End Property

#End Region

#Region "State Overrides"

    ''' <summary>
    ''' Each of the six modes adds its own tag, and Negate adds an invert tag on top. For example,
    ''' Regex with Negate set shows two tags. A mode outside the six cases adds no mode tag.
    ''' </summary>
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        Select Case MatchingMode
          Case GH_PatternMatching.MatchingMode.Equals
            tags.Add(New GH_StateTag_Equals)
          Case GH_PatternMatching.MatchingMode.Wildcards
            tags.Add(New GH_StateTag_Wildcards)
          Case GH_PatternMatching.MatchingMode.Regex
            tags.Add(New GH_StateTag_Regex)
          Case GH_PatternMatching.MatchingMode.Contains
            tags.Add(New GH_StateTag_Contains)
          Case GH_PatternMatching.MatchingMode.StartsWith
            tags.Add(New GH_StateTag_StartsWith)
          Case GH_PatternMatching.MatchingMode.EndsWith
            tags.Add(New GH_StateTag_EndsWith)
        End Select
        If (Negate) Then
          tags.Add(New GH_StateTag_Invert())
        End If
        Return tags
      End Get
    End Property

#End Region

#Region "Menu Override"

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' Output parameters get only the base menu items, with no negate or match-mode entries.
      If Kind = GH_ParamKind.output Then Return
      ' The checked state mirrors Negate, so the item shows a tick while negation is active.
      Dim filtermenu As ToolStripMenuItem = Menu_AppendItem(menu, "取反", AddressOf Menu_NegateClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Negate)

      ' Each submenu item below is checked only when its mode equals the current MatchingMode, so
      ' exactly one of the six is ticked at a time.
      Dim matchmenu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "匹配方法", Nothing, True, False)
      Menu_AppendItem(matchmenu.DropDown, "等于", AddressOf Menu_EqualsClick,
                      My.Resources.Res_ContextMenu.Modifier_Equals_16x16,
                      True, MatchingMode = GH_PatternMatching.MatchingMode.Equals).ToolTipText = "判断一段文本是否等于此参数中包含的字符"

      Menu_AppendItem(matchmenu.DropDown, "通配符", AddressOf Menu_WildcardsClick,
                      My.Resources.Res_ContextMenu.Modifier_Wildcards_16x16,
                      True, MatchingMode = GH_PatternMatching.MatchingMode.Wildcards).ToolTipText = "判断一段文本是否与通配符字符或文本模式匹配"

      Menu_AppendItem(matchmenu.DropDown, "正则表达式", AddressOf Menu_RegexClick,
                      My.Resources.Res_ContextMenu.Modifier_Regex_16x16,
                      True, MatchingMode = GH_PatternMatching.MatchingMode.Regex).ToolTipText = "判断一段文本是否与正则表达式（即 regex）模式匹配"

      Menu_AppendItem(matchmenu.DropDown, "包含", AddressOf Menu_ContainsClick,
                      My.Resources.Res_ContextMenu.Modifier_Contains_16x16,
                      True, MatchingMode = GH_PatternMatching.MatchingMode.Contains).ToolTipText = "判断一段文本是否包含此参数中的字符"

      Menu_AppendItem(matchmenu.DropDown, "以...开头", AddressOf Menu_StartsWithClick,
                      My.Resources.Res_ContextMenu.Modifier_StartsWith_16x16,
                      True, MatchingMode = GH_PatternMatching.MatchingMode.StartsWith).ToolTipText = "判断一段文本是否以此参数中的字符开头"

      Menu_AppendItem(matchmenu.DropDown, "以...结尾", AddressOf Menu_EndsWithClick,
                      My.Resources.Res_ContextMenu.Modifier_EndsWith_16x16,
                      True, MatchingMode = GH_PatternMatching.MatchingMode.EndsWith).ToolTipText = "判断一段文本是否以此参数中的字符结尾"

      ' Both new items are repositioned relative to the base menu items named by these labels.
      Menu_MoveItem(matchmenu, {"简化", "嫁接", "拍平", "反转"})
      Menu_MoveItem(filtermenu, {"简化", "嫁接", "拍平", "反转"})

    End Sub
    ''' <summary>
    ''' There is no unchanged-state guard here because a click always flips the flag.
    ''' </summary>
    Private Sub Menu_NegateClick(sender As Object, e As EventArgs)
      RecordUndoEvent("取反")
      Negate = Not Negate
      ' When the parameter is an output, the owning component is expired as well as the solution.
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub

    Private Sub Menu_EqualsClick(sender As Object, e As EventArgs)
      ' Returning early when the mode is already selected avoids recording an empty undo step and
      ' triggering a needless recompute.
      If MatchingMode = GH_PatternMatching.MatchingMode.Equals Then Return
      RecordUndoEvent("等于")
      MatchingMode = GH_PatternMatching.MatchingMode.Equals
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub

    Private Sub Menu_WildcardsClick(sender As Object, e As EventArgs)
      If MatchingMode = GH_PatternMatching.MatchingMode.Wildcards Then Return
      RecordUndoEvent("通配符")
      MatchingMode = GH_PatternMatching.MatchingMode.Wildcards
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub
    Private Sub Menu_RegexClick(sender As Object, e As EventArgs)
      If MatchingMode = GH_PatternMatching.MatchingMode.Regex Then Return
      RecordUndoEvent("正则表达式")
      MatchingMode = GH_PatternMatching.MatchingMode.Regex
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub
    Private Sub Menu_ContainsClick(sender As Object, e As EventArgs)
      If MatchingMode = GH_PatternMatching.MatchingMode.Contains Then Return
      RecordUndoEvent("包含")
      MatchingMode = GH_PatternMatching.MatchingMode.Contains
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub
    Private Sub Menu_StartsWithClick(sender As Object, e As EventArgs)
      If MatchingMode = GH_PatternMatching.MatchingMode.StartsWith Then Return
      RecordUndoEvent("以...开头")
      MatchingMode = GH_PatternMatching.MatchingMode.StartsWith
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub
    Private Sub Menu_EndsWithClick(sender As Object, e As EventArgs)
      If MatchingMode = GH_PatternMatching.MatchingMode.EndsWith Then Return
      RecordUndoEvent("以...结尾")
      MatchingMode = GH_PatternMatching.MatchingMode.EndsWith
      If Kind = GH_ParamKind.output Then
        ExpireOwner()
      End If
      ExpireSolution(True)
    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' The chosen mode is delegated to GH_PatternMatching.IsMatch, and the result is inverted when
    ''' Negate is set. For example, if IsMatch reports True for Contains with value "abc" and
    ''' pattern "b", a negated parameter returns False.
    ''' </summary>
    Public Function MatchText(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      If Not Negate Then
        Return GH_PatternMatching.IsMatch(MatchingMode, value, pattern, ignoreCase, culture)
      Else
        Return Not GH_PatternMatching.IsMatch(MatchingMode, value, pattern, ignoreCase, culture)
      End If
    End Function

#End Region

    ''' <summary>
    ''' Clears both modifiers back to Equals and not negated, the same values Write treats as
    ''' defaults and omits.
    ''' </summary>
    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      MatchingMode = GH_PatternMatching.MatchingMode.Equals
      Negate = False
    End Sub

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Text Pattern"
      End Get
    End Property

    ''' <summary>
    ''' Cancelling both prompts stops values from being picked interactively. Values come from the
    ''' custom single-value and multi-value menu items instead.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim value As String = ""
      ' The text box is prefilled only when exactly one persistent value exists. With zero or
      ' several values it opens empty.
      If PersistentDataCount = 1 Then
        Dim first As GH_String = PersistentData.FirstItem(False)
        If (first IsNot Nothing) Then value = first.ToString
      End If
      ' This guards against ToString returning Nothing, so the text box never receives a null
      ' string.
      If value Is Nothing Then value = ""

      Dim item As ToolStripMenuItem = New ToolStripMenuItem($"设置一个 {TypeName}")
      Menu_AppendTextItem(item.DropDown, value, AddressOf Menu_SingleStringValueKeyDown, Nothing, True, 200, True)
      Return item
    End Function
    Protected Overloads Sub Menu_SingleStringValueKeyDown(ByVal sender As GUI.GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Enter
          e.Handled = True

          'Empty current data.
          PersistentData.Clear()
          Dim txt As String = sender.Text
          If (txt.Length > 0) Then
            PersistentData.Append(New GH_String(txt))
          End If
          ' The modifier state must equal Shift or Control exactly, so Shift+Control together does
          ' not close the menu. Plain Enter applies the value and keeps the menu open.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If

          ' The solution is expired whether or not the menu closed, so the new value takes effect
          ' at once.
          ExpireSolution(True)

        ' Escape closes the menus without changing the persistent data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    ''' <summary>
    ''' Multiple values are edited through the shared multiline text editor item.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

  End Class
End Namespace
