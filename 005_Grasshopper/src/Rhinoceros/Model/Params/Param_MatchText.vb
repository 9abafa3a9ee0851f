' Adds a text parameter that carries, besides its string data, a matching mode and a negate flag,
' which MatchText applies when it compares a value against a pattern through GH_PatternMatching.
' Read and Write persist the mode and the flag only when they differ from Equals and False.
' StateTags shows both as tags. The context menu changes them: each handler records an undo,
' expires the owner for output parameters, and recomputes the solution. Interactive Rhino prompts
' always cancel; the persistent text is entered through a single-line box or the base multiline
' editor.
Imports System.Drawing
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_MatchText
    Inherits GH_PersistentParam(Of GH_String)

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{d0abb9f4-6c6b-47d3-993b-58507ed13071}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps this specialised parameter out of the regular toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of this parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Match Text", "Match Text", "Specialized parameter to compare string input against different comparison engines", "Params", "Model"))
      ' A freshly created parameter starts in Wildcards mode, unlike the Equals state that Read
      ' assumes for missing keys and that RemoveEffects restores.
      _MatchingMode = GH_PatternMatching.MatchingMode.Wildcards
    End Sub

    ''' <summary>
    ''' Only System.String values are wrapped directly; Nothing means this shortcut does not apply
    ''' to the given object.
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
    ''' Both fields are reset to their defaults before the optional lookups, so a file without a key
    ''' reads back as Equals and not negated instead of keeping the instance's previous state. This
    ''' matches Write, which omits default values.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim mode As Byte
      _MatchingMode = GH_PatternMatching.MatchingMode.Equals
      If reader.TryGetByte("ComparisonMode", mode) Then
        ' The stored byte is cast straight back to the enum, mirroring the CByte conversion in
        ' Write.
        _MatchingMode = CType(mode, GH_PatternMatching.MatchingMode)
      End If
      _Negate = False
      reader.TryGetBoolean("Negate", _Negate)
      Return MyBase.Read(reader)
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Only non-default values are written. For example, a parameter in Regex mode with Negate
      ' True stores both keys, while Equals with Negate False stores neither.
      If _MatchingMode <> GH_PatternMatching.MatchingMode.Equals Then
        writer.SetByte("ComparisonMode", CByte(_MatchingMode))
      End If
      If _Negate Then
        writer.SetBoolean("Negate", _Negate)
      End If
      Return MyBase.Write(writer)
    End Function

    Private _Negate As Boolean
    Public Property Negate() As Boolean
      Get
        Return _Negate
      End Get
      Set(value As Boolean)
        _Negate = value
      End Set
    End Property

    Private _MatchingMode As GH_PatternMatching.MatchingMode
    Public Property MatchingMode() As GH_PatternMatching.MatchingMode
      Get
        Return _MatchingMode
      End Get
      Set(value As GH_PatternMatching.MatchingMode)
        _MatchingMode = value
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        ' The list is rebuilt from the base tags on every read: it gets one tag for the current
        ' mode (none if the mode is outside the six cases) and an Invert tag when Negate is set.
        Dim list = MyBase.StateTags

        Select Case MatchingMode
          Case GH_PatternMatching.MatchingMode.Equals
            list.Add(New GH_StateTag_Equals())
          Case GH_PatternMatching.MatchingMode.Wildcards
            list.Add(New GH_StateTag_Wildcard())
          Case GH_PatternMatching.MatchingMode.Regex
            list.Add(New GH_StateTag_Regex())
          Case GH_PatternMatching.MatchingMode.Contains
            list.Add(New GH_StateTag_Contains())
          Case GH_PatternMatching.MatchingMode.StartsWith
            list.Add(New GH_StateTag_StartsWith())
          Case GH_PatternMatching.MatchingMode.EndsWith
            list.Add(New GH_StateTag_EndsWith())
        End Select

        If Negate Then
          list.Add(New GH_StateTag_Invert())
        End If

        Return list
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The Negate and Match Method entries are added only to non-output parameters, and each mode
      ' item is shown checked when it equals the current MatchingMode.
      If Kind <> GH_ParamKind.output Then
        Dim i1 = GH_DocumentObject.Menu_AppendItem(menu, "Negate", AddressOf Menu_NegateClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Negate)
        Dim menu_matching = GH_DocumentObject.Menu_AppendItem(menu, "Match Method", Nothing, True, False)
        Dim i2 = GH_DocumentObject.Menu_AppendItem(menu_matching.DropDown, "Equals", AddressOf Menu_EqualsClick, My.Resources.Res_ContextMenu.Modifier_Equals_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Equals)
        i2.ToolTipText = "Determine whether a piece of text equals the characters contained in this parameter."
        Dim i3 = GH_DocumentObject.Menu_AppendItem(menu_matching.DropDown, "Wildcards", AddressOf Menu_WildcardsClick, My.Resources.Res_ContextMenu.Modifier_Wildcards_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Wildcards)
        i3.ToolTipText = "Determine whether a piece of text matches a wild card character or text pattern."
        Dim i4 = GH_DocumentObject.Menu_AppendItem(menu_matching.DropDown, "Regular Expression", AddressOf Menu_RegexClick, My.Resources.Res_ContextMenu.Modifier_Regex_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Regex)
        i4.ToolTipText = "Determine whether a piece of text matches a regular expression (ie. regex) pattern."
        Dim i5 = GH_DocumentObject.Menu_AppendItem(menu_matching.DropDown, "Contains", AddressOf Menu_ContainsClick, My.Resources.Res_ContextMenu.Modifier_Contains_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.Contains)
        i5.ToolTipText = "Determine whether a piece of text contains the characters contained in this parameter."
        Dim i6 = GH_DocumentObject.Menu_AppendItem(menu_matching.DropDown, "Starts With", AddressOf Menu_StartsWithClick, My.Resources.Res_ContextMenu.Modifier_StartsWith_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.StartsWith)
        i6.ToolTipText = "Determine whether a piece of text starts with the characters contained in this parameter."
        Dim i7 = GH_DocumentObject.Menu_AppendItem(menu_matching.DropDown, "Ends With", AddressOf Menu_EndsWithClick, My.Resources.Res_ContextMenu.Modifier_EndsWith_16x16, True, MatchingMode = GH_PatternMatching.MatchingMode.EndsWith)
        i7.ToolTipText = "Determine whether a piece of text ends with the characters contained in this parameter."

        ' Repositions the Match Method submenu and the Negate item relative to the data-management
        ' entries named in the array.
        GH_DocumentObject.Menu_MoveItem(menu_matching, New String() {"Simplify", "Graft", "Flatten", "Reverse"})
        GH_DocumentObject.Menu_MoveItem(i1, New String() {"Simplify", "Graft", "Flatten", "Reverse"})
      End If
    End Sub

    ''' <summary>
    ''' The undo record is taken before the flag flips, so undoing restores the previous value.
    ''' Unlike the mode handlers, this one always toggles and always recomputes.
    ''' </summary>
    Private Sub Menu_NegateClick(sender As Object, e As EventArgs)
      Call RecordUndoEvent("Negate")
      Negate = Not Negate
      If Kind = GH_ParamKind.output Then Call ExpireOwner()
      Call ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Each mode handler does nothing when its mode is already active, so clicking the checked item
    ''' records no undo and triggers no recompute. Otherwise, output parameters expire their owning
    ''' component before the solution is expired.
    ''' </summary>
    Private Sub Menu_EqualsClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.Equals Then
        Call RecordUndoEvent("Equals")
        MatchingMode = GH_PatternMatching.MatchingMode.Equals
        If Kind = GH_ParamKind.output Then Call ExpireOwner()
        Call ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_WildcardsClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.Wildcards Then
        Call RecordUndoEvent("Wildcards")
        MatchingMode = GH_PatternMatching.MatchingMode.Wildcards
        If Kind = GH_ParamKind.output Then Call ExpireOwner()
        Call ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_RegexClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.Regex Then
        Call RecordUndoEvent("Regex")
        MatchingMode = GH_PatternMatching.MatchingMode.Regex
        If Kind = GH_ParamKind.output Then Call ExpireOwner()
        Call ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_ContainsClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.Contains Then
        Call RecordUndoEvent("Contains")
        MatchingMode = GH_PatternMatching.MatchingMode.Contains
        If Kind = GH_ParamKind.output Then Call ExpireOwner()
        Call ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_StartsWithClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.StartsWith Then
        Call RecordUndoEvent("StartsWith")
        MatchingMode = GH_PatternMatching.MatchingMode.StartsWith
        If Kind = GH_ParamKind.output Then Call ExpireOwner()
        Call ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_EndsWithClick(sender As Object, e As EventArgs)
      If MatchingMode <> GH_PatternMatching.MatchingMode.EndsWith Then
        Call RecordUndoEvent("EndsWith")
        MatchingMode = GH_PatternMatching.MatchingMode.EndsWith
        If Kind = GH_ParamKind.output Then Call ExpireOwner()
        Call ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' The mode comes from this parameter, while the pattern, case sensitivity and culture come
    ''' from the caller. When Negate is set, the engine's result is simply inverted: a True from
    ''' IsMatch becomes False.
    ''' </summary>
    Public Function MatchText(value As String, pattern As String, ignoreCase As Boolean, culture As Globalization.CultureInfo) As Boolean
      If Negate Then
        Return Not [GH_PatternMatching].IsMatch(_MatchingMode, value, pattern, ignoreCase, culture)
      Else
        Return [GH_PatternMatching].IsMatch(_MatchingMode, value, pattern, ignoreCase, culture)
      End If
    End Function

    ''' <summary>
    ''' Ensure that this param does not carry any residual effects by resetting its behaviour
    ''' </summary>
    Public Overrides Sub RemoveEffects()
      ' Resets to Equals and not negated, the same state Read assumes when the keys are absent,
      ' rather than to the constructor's Wildcards.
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
    ''' Both prompt overrides always report cancel, so this parameter offers no picking in Rhino;
    ''' values are typed into the menu text items instead.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' The box is prefilled only when exactly one persistent item exists; with zero or several
      ' items it opens blank.
      Dim str = ""
      If PersistentDataCount = 1 Then
        Dim lookat = PersistentData.FirstItem(False)
        If lookat IsNot Nothing Then
          str = lookat.ToString()
        End If
      End If
      ' Guards against ToString returning Nothing, so the text box is always given a string.
      If str Is Nothing Then
        str = ""
      End If
      Dim item = New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' Key presses in this box, including Enter and Escape, are handled by
      ' Menu_SingleStringValueKeyDown.
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, str, AddressOf Menu_SingleStringValueKeyDown, Nothing, True, 200, True)
      Return item
    End Function

    ''' <summary>
    ''' On Enter the persistent data is cleared before the new text is added, so an empty box leaves
    ''' no persistent value instead of an empty string. For example, typing "a*" stores one item
    ''' "a*", and clearing the box then pressing Enter stores none. Escape closes the menu without
    ''' changing anything.
    ''' </summary>
    Protected Sub Menu_SingleStringValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True
          PersistentData.Clear()
          Dim str = sender.Text
          If str.Length > 0 Then
            PersistentData.Append(New GH_String(str))
          End If
          ' The comparisons are exact, so the whole menu closes only for Shift alone or Control
          ' alone; with Shift+Control, or no modifier, the menu stays open after the value is
          ' committed.
          If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          ' The solution is recomputed even when the entered text equals the previous value.
          ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Several values are edited through the base class's multiline text editor item rather than
      ' the single-line box above.
      Return Menu_CreateMultilineTextEditItem()
    End Function
  End Class
End Namespace
