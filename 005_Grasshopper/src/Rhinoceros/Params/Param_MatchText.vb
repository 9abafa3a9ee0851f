' Holds a text pattern as persistent data and tests strings against it with a selectable matching
' mode, which can also be inverted. The mode and the negate flag are changed from the context
' menu, saved and loaded by Write and Read, shown as state tags, and cleared by RemoveEffects.
' MatchText reads both flags and passes the mode to GH_PatternMatching.IsMatch. The interactive
' prompts are cancelled, so the pattern is entered through text boxes in the menu.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports My.Resources
Imports System.Globalization
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_MatchText
    Inherits GH_PersistentParam(Of GH_String)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Match Text", "Match Text", "Specialized parameter to compare string input against different comparison engines", "Params", "Model"))
      ' A new instance starts in Wildcards mode. A file with no mode key loads as Equals instead,
      ' because Read and Write treat Equals as the default.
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

    Protected Overrides Function PreferredCast(data As Object) As GH_String
      ' Only a raw String is converted here. Every other input returns Nothing from this method.
      If TypeOf data Is String Then
        Return New GH_String(CType(data, String))
      End If

      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

    ''' <summary>
    ''' Read sets both flags to their defaults first. Keys that Write left out then come back as
    ''' Equals and not negated, rather than keeping whatever this instance held before.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      MatchingMode = GH_PatternMatching.MatchingMode.Equals
      Dim mode As Byte

      If reader.TryGetByte("ComparisonMode", mode) Then
        ' The stored byte is cast straight back to the enum value written by Write.
        MatchingMode = CType(mode, GH_PatternMatching.MatchingMode)
      End If

      Negate = False
      ' The property is passed ByRef, so VB uses a temporary and copies it back. If the key is
      ' missing, Negate stays False.
      reader.TryGetBoolean("Negate", Negate)
      Return MyBase.Read(reader)
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Only values that differ from the defaults are written. For example, Equals with Negate
      ' False writes neither key, and Read restores exactly those values.
      If MatchingMode <> GH_PatternMatching.MatchingMode.Equals Then writer.SetByte("ComparisonMode", CByte(MatchingMode))
      If Negate Then writer.SetBoolean("Negate", Negate)
      Return MyBase.Write(writer)
    End Function

    Public Property Negate As Boolean

    Public Property MatchingMode As GH_PatternMatching.MatchingMode

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' The tag list starts from the base tags. One tag is added for the current mode, plus an
        ' Invert tag when Negate is set, so the canvas shows both settings.
        Dim tags = MyBase.StateTags
        Select Case MatchingMode
          Case GH_PatternMatching.MatchingMode.Equals
            tags.Add(New GH_StateTag_Equals())
          Case GH_PatternMatching.MatchingMode.Wildcards
            tags.Add(New GH_StateTag_Wildcards())
          Case GH_PatternMatching.MatchingMode.Regex
            tags.Add(New GH_StateTag_Regex())
          Case GH_PatternMatching.MatchingMode.Contains
            tags.Add(New GH_StateTag_Contains())
          Case GH_PatternMatching.MatchingMode.StartsWith
            tags.Add(New GH_StateTag_StartsWith())
          Case GH_PatternMatching.MatchingMode.EndsWith
            tags.Add(New GH_StateTag_EndsWith())
        End Select
        If Negate Then
          tags.Add(New GH_StateTag_Invert())
        End If
        Return tags
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The Negate toggle and the Match Method submenu are offered only when the parameter is not
      ' an output.
      If Not Kind = GH_ParamKind.output Then
        Dim negmi = Menu_AppendItem(menu, "Negate", New EventHandler(AddressOf Menu_NegateClick), Res_ContextMenu.Modifier_Invert_16x16, True, Negate)
        Dim mdm = Menu_AppendItem(menu, "Match Method", Nothing, True, False)
        ' Each entry is checked when its mode is the current one, so exactly one of the six
        ' appears selected.
        Menu_AppendItem(mdm.DropDown, "Equals", New EventHandler(AddressOf Menu_EqualsClick), Res_ContextMenu.Modifier_Equals_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Equals).ToolTipText = "Determine whether a piece of text equals the characters contained in this parameter."
        Menu_AppendItem(mdm.DropDown, "Wildcards", New EventHandler(AddressOf Menu_WildcardsClick), Res_ContextMenu.Modifier_Wildcards_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Wildcards).ToolTipText = "Determine whether a piece of text matches a wild card character or text pattern."
        Menu_AppendItem(mdm.DropDown, "Regular Expression", New EventHandler(AddressOf Menu_RegexClick), Res_ContextMenu.Modifier_Regex_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Regex).ToolTipText = "Determine whether a piece of text matches a regular expression (ie. regex) pattern."
        Menu_AppendItem(mdm.DropDown, "Contains", New EventHandler(AddressOf Menu_ContainsClick), Res_ContextMenu.Modifier_Contains_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Contains).ToolTipText = "Determine whether a piece of text contains the characters contained in this parameter."
        Menu_AppendItem(mdm.DropDown, "Starts With", New EventHandler(AddressOf Menu_StartsWithClick), Res_ContextMenu.Modifier_StartsWith_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.StartsWith).ToolTipText = "Determine whether a piece of text starts with the characters contained in this parameter."
        Menu_AppendItem(mdm.DropDown, "Ends With", New EventHandler(AddressOf Menu_EndsWithClick), Res_ContextMenu.Modifier_EndsWith_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.EndsWith).ToolTipText = "Determine whether a piece of text ends with the characters contained in this parameter."

        Menu_MoveItem(mdm, "Simplify", "Graft", "Flatten", "Reverse")
        Menu_MoveItem(negmi, "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub
    ''' <summary>
    ''' The undo record is taken before the flag flips, so undo restores the earlier value.
    ''' </summary>
    Private Sub Menu_NegateClick(sender As Object, e As EventArgs)
      RecordUndoEvent("Negate")
      Negate = Not Negate
      ' For an output parameter the owning component is expired as well. The solution is then
      ' recomputed either way.
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub

    Private Sub Menu_EqualsClick(sender As Object, e As EventArgs)
      ' Picking the mode that is already active does nothing, so no undo record and no recompute
      ' happen. The other five mode handlers follow the same pattern.
      If MatchingMode <> GH_PatternMatching.MatchingMode.Equals Then
        RecordUndoEvent("Equals")

        MatchingMode = GH_PatternMatching.MatchingMode.Equals

        If Kind = GH_ParamKind.output Then ExpireOwner()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_WildcardsClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.Wildcards Then
        RecordUndoEvent("Wildcards")

        MatchingMode = GH_PatternMatching.MatchingMode.Wildcards

        If Kind = GH_ParamKind.output Then ExpireOwner()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_RegexClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.Regex Then
        RecordUndoEvent("Regex")

        MatchingMode = GH_PatternMatching.MatchingMode.Regex

        If Kind = GH_ParamKind.output Then ExpireOwner()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_ContainsClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.Contains Then
        RecordUndoEvent("Contains")

        MatchingMode = GH_PatternMatching.MatchingMode.Contains

        If Kind = GH_ParamKind.output Then ExpireOwner()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_StartsWithClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.StartsWith Then
        RecordUndoEvent("StartsWith")

        MatchingMode = GH_PatternMatching.MatchingMode.StartsWith

        If Kind = GH_ParamKind.output Then ExpireOwner()
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_EndsWithClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.EndsWith Then
        RecordUndoEvent("EndsWith")

        MatchingMode = GH_PatternMatching.MatchingMode.EndsWith

        If Kind = GH_ParamKind.output Then ExpireOwner()
        ExpireSolution(True)
      End If
    End Sub

    Public Function MatchText(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      ' Negate inverts the result for any mode. For example, with Contains and pattern "wall", the
      ' value "Wall A" with ignoreCase True gives False when negated.
      If Not Negate Then
        Return GH_PatternMatching.IsMatch(MatchingMode, value, pattern, ignoreCase, culture)
      Else
        Return Not GH_PatternMatching.IsMatch(MatchingMode, value, pattern, ignoreCase, culture)
      End If
    End Function

    ''' <summary>
    ''' Matches as model names are compared: ignoring case, in the invariant culture.
    ''' </summary>
    Public Function MatchText(value As String, pattern As String) As Boolean
      ' This overload always ignores case and uses the invariant culture, whatever the caller's
      ' culture is.
      Return MatchText(value, pattern, True, CultureInfo.InvariantCulture)
    End Function

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      ' The reset uses the serialization defaults, Equals and not negated, not the constructor's
      ' Wildcards.
      MatchingMode = GH_PatternMatching.MatchingMode.Equals
      Negate = False
    End Sub

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Text Pattern"
      End Get
    End Property

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' Both prompts return cancel, so no value can be picked interactively.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' The text box is pre-filled only when exactly one persistent item exists. With zero items or
    ''' several, it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str = ""

      If (PersistentDataCount = 1) Then
        Dim firstItem = PersistentData.FirstItem(False)
        If Not firstItem Is Nothing Then
          str = firstItem.ToString()
        End If
      End If

      ' ToString on the item may return Nothing, so the value is set back to an empty string
      ' before use.
      If str Is Nothing Then
        str = ""
      End If

      Dim item = New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' Key presses in the text box go to Menu_SingleStringValueKeyDown, which commits the value.
      Menu_AppendTextItem(item.DropDown, str, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SingleStringValueKeyDown), Nothing, True, 200, True)
      Return item
    End Function
    ''' <summary>
    ''' Only Return and Escape are handled. Other keys fall through, so the text box edits normally.
    ''' </summary>
    Protected Sub Menu_SingleStringValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Dim key As Keys = e.KeyCode
      Select Case key
        Case Keys.Return
          e.Handled = True
          ' Return replaces all persistent data with the typed text. Empty text leaves the
          ' parameter with no persistent values. For example, typing "*wall*" leaves a single
          ' item.
          PersistentData.Clear()
          Dim text As String
          text = sender.Text
          If (text.Length > 0) Then PersistentData.Append(New GH_String(text))
          ' The whole menu closes only when Shift or Control alone is held. Without either, the
          ' menu stays open for further edits.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then sender.CloseEntireMenuStructure()
          ExpireSolution(True)
        Case Keys.Escape
          ' Escape closes the menu without touching the persistent data.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Several values are edited in a multiline text editor instead of the single-line box.
      Return Menu_CreateMultilineTextEditItem()
    End Function
  End Class
End Namespace
