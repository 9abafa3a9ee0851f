' Holds complex numbers for a parameter that can post-process values with expressions. Values pass
' to the expression engine as GH_Variant and come back through ConvertVar2T, and only complex
' results survive that return trip. The parameter menu offers a single text box for one persistent
' value. While typing, the text turns red whenever it cannot be parsed. Pressing Enter replaces
' the persistent data with the parsed value and expires the solution, and no multi-value menu item
' is offered.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Complex
    Inherits GH_ExpressionParam(Of GH_ComplexNumber)

    Sub New()
      MyBase.New("Complex", "C", "Represents a collection of complex numbers", "Params", "Primitive")
    End Sub

    Protected Overrides Function InstantiateT() As GH_ComplexNumber
      Return New GH_ComplexNumber()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ComplexNumber) As GH_GetterResult
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_ComplexNumber)) As GH_GetterResult
    End Function

    ''' <summary>
    ''' Wraps the raw complex value so that expressions can operate on it.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(ByVal T As GH_ComplexNumber) As GH_Variant
      Return New GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Only a variant of complex type converts back, and a null variant or a variant of any other
    ''' type yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(ByVal [var] As GH_Variant) As GH_ComplexNumber
      If [var] Is Nothing Then Return Nothing
      If [var].Type = GH_VariantType.complex Then Return New GH_ComplexNumber([var]._Complex)
      Return Nothing
    End Function
    ''' <summary>
    ''' Only objects that are already Complex are wrapped here, and anything else returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ComplexNumber
      If TypeOf data Is Complex Then
        Return New GH_ComplexNumber(CType(data, Complex))
      End If
      Return Nothing
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Combines two exposure flags with a bitwise Or.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Complex_24x24
      End Get
    End Property
    Protected Overrides Function Menu_CustomSingleValueItem() As Windows.Forms.ToolStripMenuItem
      Dim current As String = ""
      ' The box is pre-filled only when exactly one persistent item exists, so with zero or
      ' several items it starts empty.
      If Me.PersistentDataCount = 1 Then
        Dim comp As GH_ComplexNumber = Me.PersistentData.FirstItem(False)
        If comp IsNot Nothing Then current = comp.ToString
      End If

      Dim ico As New Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' The key-down handler commits the text on Enter, and the text-changed handler only
      ' validates it.
      Dim box As ToolStripTextBox = Menu_AppendTextItem(ico.DropDown, current, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleComplexValueTextChanged, True, 200, True)
      Return ico
    End Function
    ''' <summary>
    ''' Empty text is shown in the normal colour because committing it simply clears the persistent
    ''' data.
    ''' </summary>
    Protected Sub Menu_SingleComplexValueTextChanged(ByVal sender As GUI.GH_MenuTextBox, ByVal text As String)
      If text.Length = 0 Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      ' A throwaway complex number's proxy does the parsing, so validating never touches the
      ' persistent data.
      Dim proxy As IGH_GooProxy = New GH_ComplexNumber().EmitProxy
      If proxy.FromString(text) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If
    End Sub
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GUI.GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          ' The event is recorded before the data is cleared, so it comes ahead of the change.
          RecordPersistentDataEvent("Set complex")
          e.Handled = True

          ' Clearing happens before parsing. Empty or unparseable text therefore leaves no
          ' persistent data rather than the old value.
          PersistentData.Clear()
          Dim str As String = sender.Text
          If str.Length > 0 Then
            Dim p As IGH_GooProxy = New GH_ComplexNumber().EmitProxy
            ' After a successful FromString the parsed value lives in the proxy's owner, which is
            ' where it is taken from.
            If p.FromString(str) Then PersistentData.Append(CType(p.ProxyOwner, GH_ComplexNumber).DuplicateComplex)
          End If

          ' Equality is tested against ModifierKeys, so holding Shift alone or Control alone
          ' closes the menu, but Shift+Control together does not. Without a modifier the menu
          ' stays open for further edits.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          Me.TriggerAutoSave()
          ' Expiring with True triggers a new solution so downstream objects see the new value.
          Me.ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
    ''' <summary>
    ''' Returning Nothing means only the single-value text box appears in the menu.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As Windows.Forms.ToolStripMenuItem
      Return Nothing
    End Function

    ''' <summary>
    ''' Assembles the help page through the formatter, which gives it a title, a description and
    ''' three remarks, each black on white.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim str As New GUI.HTML.GH_HtmlFormatter(Me)
      str.Title = "Complex parameter"
      str.Description = "Represents a collection of complex numbers. " & _
                        "Complex parameters are capable of storing persistent data. " & _
                        "You can set the persistent records through the parameter menu."
      str.ContactURI = "support@vendor.example"

      str.AddRemark( _
        "Values that pass through this parameter can be post-processed by any expression " & _
          "by setting a custom expression string in the parameter menu. " & _
          "Note that expressions can result in invalid numbers. <BR> " & _
          Environment.NewLine & _
          "If the result of an expression is not a valid complex number, " & _
          "the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", _
        GUI.HTML.GH_HtmlFormatterPalette.Black, _
        GUI.HTML.GH_HtmlFormatterPalette.White)

      str.AddRemark( _
        "Complex parameters accept data in multiple formats. " & _
        "When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. " & _
        "When confronted with Strings, a textual evaluation is performed.",
        GUI.HTML.GH_HtmlFormatterPalette.Black, _
        GUI.HTML.GH_HtmlFormatterPalette.White)

      str.AddRemark( _
        "If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
        GUI.HTML.GH_HtmlFormatterPalette.Black, _
        GUI.HTML.GH_HtmlFormatterPalette.White)
      Return str.HtmlFormat
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A constant GUID, so every instance reports the same ComponentGuid.
        Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
      End Get
    End Property
  End Class

End Namespace
