' Defines a Grasshopper parameter that stores complex numbers on top of an expression-capable
' parameter base. Values are wrapped in GH_Variant so expressions can process them, and only
' results that are still complex convert back. Persistent data is entered through a menu text box.
' While the user types, the text is parsed through a throwaway proxy, and on Enter the parameter
' records undo, replaces its persistent data, autosaves and expires the solution. Picking prompts
' and the multi-value menu are disabled.
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Complex
    Inherits GH_ExpressionParam(Of GH_ComplexNumber)

    Public Sub New()
      MyBase.New("Complex", "C", "Contains a collection of complex numbers", "Params", "Primitive")
    End Sub

    ''' <summary>
    ''' Supplies the fresh, empty value the base class uses whenever it needs a new instance of the
    ''' parameter's type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_ComplexNumber
      Return New GH_ComplexNumber()
    End Function

    ''' <summary>
    ''' Returning cancel means no interactive prompt ever supplies a value, so values come only from
    ''' the menu text box or incoming data.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ComplexNumber) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_ComplexNumber)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Wraps the complex value so the base class's expression evaluator can operate on it.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As GH_ComplexNumber) As GH_Variant
      Return New GH_Variant(T.Value)
    End Function

    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_ComplexNumber
      ' Expression results of any other variant type, such as a plain real number, are not
      ' converted and yield Nothing.
      If var Is Nothing Then Return Nothing
      If var.Type = GH_VariantType.complex Then
        Return New GH_ComplexNumber(var._Complex)
      End If
      Return Nothing
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_ComplexNumber
      ' Only an actual Complex object is accepted here; anything else returns Nothing, meaning
      ' there is no preferred conversion.
      If TypeOf data Is Complex Then
        Return New GH_ComplexNumber(CType(data, Complex))
      End If
      Return Nothing
    End Function
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Complex_24x24
      End Get
    End Property

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim current_value As String = ""
      Dim item As ToolStripMenuItem

      ' The text box is pre-filled only when exactly one persistent value exists; with zero or
      ' several values it starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim data As GH_ComplexNumber = Me.PersistentData.FirstItem(False)
        If (Not data Is Nothing) Then
          current_value = data.ToString()
        End If
      End If

      item = New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' Pressing a key commits the value, and each text change re-validates it live.
      Dim box As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(item.DropDown, current_value, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleComplexValueTextChanged, True, 200, True)
      Return item
    End Function

    Protected Sub Menu_SingleComplexValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' An empty box counts as valid, because committing it simply clears the persistent data.
      If (text.Length = 0) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        ' The proxy is used only to test whether the text parses; nothing from it is kept here.
        Dim cn As IGH_GooProxy = New GH_ComplexNumber().EmitProxy()
        If (cn.FromString(text)) Then
          DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Else
          DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
        End If
      End If
    End Sub

    Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
          Exit Sub
        Case Keys.Enter
          ' The undo record is taken before clearing, so the previous values can be restored.
          RecordPersistentDataEvent("Set complex")
          e.Handled = True

          ' Data is cleared first, so unparseable text leaves the parameter with no persistent
          ' values. For example, typing "abc" and pressing Enter empties it.
          Me.PersistentData.Clear()

          Dim text As String = sender.Text
          If (text.Length > 0) Then
            Dim cn As IGH_GooProxy = New GH_ComplexNumber().EmitProxy()
            If (cn.FromString(text)) Then
              ' The parsed value is duplicated before it is appended, so the stored item is
              ' separate from the proxy's owner.
              Me.PersistentData.Append(CType(cn.ProxyOwner, GH_ComplexNumber).DuplicateComplex())
            End If
          End If

          ' Holding Shift or Control while pressing Enter also closes the menu; otherwise it stays
          ' open for further edits.
          If Control.ModifierKeys = Keys.Shift Or _
             Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If

          TriggerAutoSave()
          ' Expiring the solution makes downstream objects recompute with the new value.
          ExpireSolution(True)
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Returning Nothing means the menu offers no item for entering several values.
      Return Nothing
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Builds the help page from a title, a description and three remarks.
      Dim main As New GH_HtmlFormatter(Me) With {
        .Title = "Complex parameter",
        .Description = "Represents a collection of complex numbers. Complex parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      }

      main.ContactURI = "support@vendor.example"

      main.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers. <BR> " & Environment.NewLine & "If the result of an expression is not a valid complex number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      main.AddRemark("Complex parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      main.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return main.HtmlFormat()
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' This fixed identifier is the identity of the parameter type, so it must not change.
        Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
      End Get
    End Property
  End Class
End Namespace
