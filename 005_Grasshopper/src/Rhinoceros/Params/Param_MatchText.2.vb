' Stores a text pattern as persistent string data, plus a matching mode and a negate flag that
' MatchText applies when testing a value against a pattern through GH_PatternMatching.IsMatch.
' Mode and flag appear as state tags and can be edited from the context menu, but only on input
' parameters. Write saves each one only when it differs from its default, and Read resets both to
' those defaults before reading, so an absent key means Equals or not negated. Pattern text is
' entered by typing in the menu, because both value prompts cancel.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml.Serialization

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_MatchText
    Inherits GH_PersistentParam(Of GH_String)

    ''' <summary>
    ''' Inverts every MatchText result when set, and adds the Invert state tag.
    ''' </summary>
    Private _Negate As Boolean
    ''' <summary>
    ''' Selects which comparison GH_PatternMatching uses; persisted as a single byte.
    ''' </summary>
    Private _MatchingMode As GH_PatternMatching.MatchingMode

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{d0abb9f4-6c6b-47d3-993b-58507ed13071}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the component toolbar.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_String_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Match Text", "Match Text", "Specialized parameter to compare string input against different comparison engines", "Params", "Model"))
      ' New instances start in Wildcards mode, while Read and RemoveEffects fall back to Equals.
      MatchingMode = GH_PatternMatching.MatchingMode.Wildcards
    End Sub

    ''' <summary>
    ''' Only a plain String is wrapped directly; any other input type returns Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_String
      If TypeOf data Is String Then
        Return New GH_String(DirectCast(data, String))
      End If
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reset first because Write omits the key for Equals, so a file without "ComparisonMode"
      ' must load as Equals.
      MatchingMode = GH_PatternMatching.MatchingMode.Equals
      Dim mode As Byte = 0
      If reader.TryGetByte("ComparisonMode", mode) Then
        ' The stored byte is cast straight back to the enum, mirroring the byte cast in Write.
        MatchingMode = CType(mode, GH_PatternMatching.MatchingMode)
      End If

      ' VB passes the property ByRef through a temporary that is copied back, so this False stays
      ' when the "Negate" key is absent.
      Negate = False
      reader.TryGetBoolean("Negate", Negate)

      Return MyBase.Read(reader)
    End Function
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Default values are not written, which keeps the file small and relies on the defaults in
      ' Read.
      If MatchingMode <> GH_PatternMatching.MatchingMode.Equals Then
        writer.SetByte("ComparisonMode", CType(MatchingMode, Byte))
      End If

      If Negate Then writer.SetBoolean("Negate", Negate)

      Return MyBase.Write(writer)
    End Function
    Public Property Negate As Boolean
      Get
        Return _Negate
      End Get
      Set(value As Boolean)
        _Negate = value
      End Set
    End Property
    Public Property MatchingMode As GH_PatternMatching.MatchingMode
      Get
        Return _MatchingMode
      End Get
      Set(value As GH_PatternMatching.MatchingMode)
        _MatchingMode = value
      End Set
    End Property
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' Base tags come first; at most one mode tag is added, then Invert when negated.
        Dim list As GH_StateTagList = MyBase.StateTags
        Select Case Me.MatchingMode
          Case GH_PatternMatching.MatchingMode.Equals
            list.Add(New GH_StateTag_Equals)
          Case GH_PatternMatching.MatchingMode.Wildcards
            list.Add(New GH_StateTag_Wildcards)
          Case GH_PatternMatching.MatchingMode.Regex
            list.Add(New GH_StateTag_Regex)
          Case GH_PatternMatching.MatchingMode.Contains
            list.Add(New GH_StateTag_Contains)
          Case GH_PatternMatching.MatchingMode.StartsWith
            list.Add(New GH_StateTag_StartsWith)
          Case GH_PatternMatching.MatchingMode.EndsWith
            list.Add(New GH_StateTag_EndsWith)
        End Select

        If Negate Then
          list.Add(New GH_StateTag_Invert)
        End If

        Return list
      End Get
    End Property
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)

      MyBase.AppendAdditionalMenuItems(menu)

      ' Output parameters get the base menu only, with no Negate or Match Method items.
      If Kind = GH_ParamKind.output Then Return

      ' Shown as a checked item when Negate is set.
      Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Negate", AddressOf Menu_NegateClick, My.Resources.Res_ContextMenu.Modifier_Invert_16x16, True, Negate)

      ' Submenu header only; each mode item inside carries its own click handler and a check mark
      ' for the active mode.
      Dim mni As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Match Method", Nothing, True, False)

      GH_DocumentObject.Menu_AppendItem(mni.DropDown, "Equals", AddressOf Menu_EqualsClick, My.Resources.Res_ContextMenu.Modifier_Equals_16x16, True, Me.MatchingMode = GH_PatternMatching.MatchingMode.Equals).ToolTipText = "Determine whether a piece of text equals the characters contained in this parameter."
      GH_DocumentObject.Menu_AppendItem(mni.DropDown, "Wildcards", AddressOf Menu_WildcardsClick, My.Resources.Res_ContextMenu.Modifier_Wildcards_16x16, True, Me.MatchingMode = GH_PatternMatching.MatchingMode.Wildcards).ToolTipText = "Determine whether a piece of text matches a wild card character or text pattern."
      GH_DocumentObject.Menu_AppendItem(mni.DropDown, "Regular Expression", AddressOf Menu_RegexClick, My.Resources.Res_ContextMenu.Modifier_Regex_16x16, True, Me.MatchingMode = GH_PatternMatching.MatchingMode.Regex).ToolTipText = "Determine whether a piece of text matches a regular expression (ie. regex) pattern."
      GH_DocumentObject.Menu_AppendItem(mni.DropDown, "Contains", AddressOf Menu_ContainsClick, My.Resources.Res_ContextMenu.Modifier_Contains_16x16, True, Me.MatchingMode = GH_PatternMatching.MatchingMode.Contains).ToolTipText = "Determine whether a piece of text contains the characters contained in this parameter."
      GH_DocumentObject.Menu_AppendItem(mni.DropDown, "Starts With", AddressOf Menu_StartsWithClick, My.Resources.Res_ContextMenu.Modifier_StartsWith_16x16, True, Me.MatchingMode = GH_PatternMatching.MatchingMode.StartsWith).ToolTipText = "Determine whether a piece of text starts with the characters contained in this parameter."
      GH_DocumentObject.Menu_AppendItem(mni.DropDown, "Ends With", AddressOf Menu_EndsWithClick, My.Resources.Res_ContextMenu.Modifier_EndsWith_16x16, True, Me.MatchingMode = GH_PatternMatching.MatchingMode.EndsWith).ToolTipText = "Determine whether a piece of text ends with the characters contained in this parameter."

      ' Both added items are repositioned relative to the standard Simplify/Graft/Flatten/Reverse
      ' entries.
      GH_DocumentObject.Menu_MoveItem(mni, "Simplify", "Graft", "Flatten", "Reverse")
      GH_DocumentObject.Menu_MoveItem(item, "Simplify", "Graft", "Flatten", "Reverse")
    End Sub
    ''' <summary>
    ''' Each handler records undo before changing state so undo restores the old value; an output
    ''' also expires its owner, then ExpireSolution(True) recomputes.
    ''' </summary>
    Private Sub Menu_NegateClick(sender As [Object], e As System.EventArgs)
      RecordUndoEvent("Negate")
      Negate = Not Negate
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_EqualsClick(sender As [Object], e As System.EventArgs)
      ' Choosing the already active mode returns early, so no undo record or recompute happens;
      ' the other mode handlers follow the same pattern.
      If MatchingMode = GH_PatternMatching.MatchingMode.Equals Then Return

      RecordUndoEvent("Equals")
      Me.MatchingMode = GH_PatternMatching.MatchingMode.Equals
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_WildcardsClick(sender As [Object], e As System.EventArgs)
      If Me.MatchingMode = GH_PatternMatching.MatchingMode.Wildcards Then Return

      RecordUndoEvent("Wildcards")
      Me.MatchingMode = GH_PatternMatching.MatchingMode.Wildcards
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_RegexClick(sender As [Object], e As System.EventArgs)
      If Me.MatchingMode = GH_PatternMatching.MatchingMode.Regex Then Return

      RecordUndoEvent("Regex")
      Me.MatchingMode = GH_PatternMatching.MatchingMode.Regex
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_ContainsClick(sender As [Object], e As System.EventArgs)
      If Me.MatchingMode = GH_PatternMatching.MatchingMode.Contains Then Return

      RecordUndoEvent("Contains")
      Me.MatchingMode = GH_PatternMatching.MatchingMode.Contains
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_StartsWithClick(sender As [Object], e As System.EventArgs)
      If Me.MatchingMode = GH_PatternMatching.MatchingMode.StartsWith Then Return

      RecordUndoEvent("StartsWith")
      Me.MatchingMode = GH_PatternMatching.MatchingMode.StartsWith
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_EndsWithClick(sender As [Object], e As System.EventArgs)
      If Me.MatchingMode = GH_PatternMatching.MatchingMode.EndsWith Then Return

      RecordUndoEvent("EndsWith")
      Me.MatchingMode = GH_PatternMatching.MatchingMode.EndsWith
      If Kind = GH_ParamKind.output Then ExpireOwner()
      ExpireSolution(True)
    End Sub


    ''' <summary>
    ''' Passes mode, value, pattern, case flag and culture to IsMatch; with Negate set, the result
    ''' is flipped, so a match that IsMatch reports as True yields False.
    ''' </summary>
    Public Function MatchText(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      If Not Negate Then
        Return GH_PatternMatching.IsMatch(Me.MatchingMode, value, pattern, ignoreCase, culture)
      Else
        Return Not GH_PatternMatching.IsMatch(Me.MatchingMode, value, pattern, ignoreCase, culture)
      End If
    End Function

    ''' <summary>
    ''' Restores the same defaults that Read assumes when keys are absent: Equals and not negated.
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

#Region "ntr"
    ''' <summary>
    ''' Both prompts cancel, so persistent values come only from the menu text items.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The text box is prefilled only when exactly one persistent value exists; with zero or
    ''' several it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim first As GH_String = Nothing
      Dim text = ""

      If PersistentDataCount = 1 Then
        first = PersistentData.FirstItem(False)
        If first IsNot Nothing Then text = first.ToString()
      End If

      ' Guards against ToString returning Nothing so the text box always gets a string.
      If text Is Nothing Then text = ""

      Dim item_single As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      GH_DocumentObject.Menu_AppendTextItem(item_single.DropDown, text, AddressOf Menu_SingleStringValueKeyDown, Nothing, True, 200, True)

      Return item_single
    End Function

    ''' <summary>
    ''' Enter replaces all persistent data with the typed text and recomputes; Escape closes the
    ''' menu without changing data.
    ''' </summary>
    Protected Sub Menu_SingleStringValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          e.Handled = True

          PersistentData.Clear()

          Dim value = sender.Text
          ' Empty text leaves the data cleared instead of storing an empty string.
          If value.Length > 0 Then
            PersistentData.Append(New GH_String(value))
          End If

          ' Only Shift alone or Control alone closes the menu; plain Enter keeps it open for
          ' further edits.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If

          Me.ExpireSolution(True)
          Exit Select

        Case Keys.Escape
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    ''' <summary>
    ''' Several values are edited through the multiline text editor item.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function
#End Region

  End Class
End Namespace
