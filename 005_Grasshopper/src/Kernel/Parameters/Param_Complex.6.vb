' Defines a complex-number parameter built on GH_ExpressionParam, so values passing through it can
' be post-processed by expressions. ConvertT2Var and ConvertVar2T move values between
' GH_ComplexNumber and GH_Variant. Any variant that is missing or not complex converts to Nothing.
' The menu supplies a text box that validates each edit by parsing it through a GH_ComplexNumber
' proxy and turns red when parsing fails. Pressing Return commits the parsed value as the only
' persistent entry, records undo, triggers autosave and expires the solution. No multi-value menu
' item is supplied.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Parameters
    Public Class Param_Complex
        Inherits GH_ExpressionParam(Of GH_ComplexNumber)

        ''' <summary>
        ''' Unlike Param_Colour, this base constructor takes the name, nickname, description,
        ''' category and subcategory strings directly.
        ''' </summary>
        Public Sub New()
            MyBase.New("Complex", "C", "Represents a collection of complex numbers", "Params", "Primitive")
        End Sub

        Protected Overrides Function InstantiateT() As GH_ComplexNumber
            Return New GH_ComplexNumber
        End Function

#Region "Drop-down options"
        Protected Overrides Function Prompt_Singular(ByRef value As GH_ComplexNumber) As GH_GetterResult
        End Function
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_ComplexNumber)) As GH_GetterResult
        End Function
        ''' <summary>
        ''' T must not be Nothing, as its Value is read unconditionally to build the variant.
        ''' </summary>
        Protected Overrides Function ConvertT2Var(T As GH_ComplexNumber) As GH_Variant
            Return New GH_Variant(T.Value)
        End Function
        ''' <summary>
        ''' Both a missing variant and a variant of any non-complex type yield Nothing; only
        ''' GH_VariantType.complex is unwrapped through _Complex.
        ''' </summary>
        Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_ComplexNumber
            If var Is Nothing Then
                Return Nothing
            End If

            If var.Type = GH_VariantType.complex Then
                Return New GH_ComplexNumber(var._Complex)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Only a boxed Complex is wrapped here; other inputs return Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ComplexNumber
            If TypeOf (data) Is Complex Then
                Return New GH_ComplexNumber(CType(data, Complex))
            End If

            Return Nothing
        End Function
#End Region

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Complex_24x24
            End Get
        End Property

        ''' <summary>
        ''' The text box is pre-filled only when exactly one persistent value exists. With zero or
        ''' several values it starts empty, so pressing Return on an untouched box clears the data.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim current_value As String = ""
            If (PersistentDataCount = 1) Then
                current_value = PersistentData(0).ToString()
            End If

            Dim menu_item = New ToolStripMenuItem(String.Format("Set {0}", TypeName))
            ' Menu_SingleDoubleValueKeyDown handles committing on key presses, and
            ' Menu_SingleComplexValueTextChanged validates each edit.
            Dim text_box = Menu_AppendGenericTextItem(menu_item.DropDown, current_value, AddressOf Me.Menu_SingleDoubleValueKeyDown, AddressOf Me.Menu_SingleComplexValueTextChanged, True, 200, True)
            Return menu_item
        End Function

        ''' <summary>
        ''' Empty text keeps the normal colour, because committing it simply clears the data rather
        ''' than failing.
        ''' </summary>
        Protected Sub Menu_SingleComplexValueTextChanged(ByVal sender As GH_MenuTextBoxCollection, ByVal iText As String)
            If iText.Length = 0 Then
                CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
            Else
                ' A fresh proxy is emitted for each edit, so validation never touches stored data.
                ' FromString's result alone decides between red and the normal text colour.
                Dim proxy As IGH_GooProxy = New GH_ComplexNumber().EmitProxy()
                If Not proxy.FromString(iText) Then
                    CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
                Else
                    CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
                End If
            End If
        End Sub
        ''' <summary>
        ''' Return commits the text and Escape closes the menu; any other key is ignored here.
        ''' </summary>
        Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Return
                    ' Undo is recorded before ClearPersistentData so the previous values can be
                    ' restored. The data is cleared even if parsing then fails, which leaves the
                    ' parameter empty.
                    RecordPersistentDataEvent("Set complex")
                    e.Handled = True
                    ClearPersistentData()

                    Dim Text As String = sender.Text

                    If Text.Length > 0 Then
                        Dim proxy As IGH_GooProxy = New GH_ComplexNumber().EmitProxy()
                        If proxy.FromString(Text) Then
                            ' The parsed value is read from the proxy's owner and added as the
                            ' only persistent entry.
                            PersistentData.Add(CType(proxy.ProxyOwner, GH_ComplexNumber).DuplicateComplex())
                        End If
                    End If

                    ' The menu closes only when the held modifier is exactly Shift or exactly
                    ' Control. For example, with Shift held, ModifierKeys equals Keys.Shift, so
                    ' the first test fails and close_menu becomes True. Plain Return, or Shift and
                    ' Control together, keeps the menu open for further edits.
                    Dim close_menu As Boolean = If(Control.ModifierKeys <> Keys.Shift AndAlso Control.ModifierKeys <> Keys.Control, False, True)
                    If close_menu Then
                        sender.CloseEntireMenuStructure()
                    End If

                    ' Autosave and solution expiry run on every Return, even when the text was
                    ' empty or could not be parsed.
                    TriggerAutoSave()
                    ExpireSolution(True)
                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub

        ''' <summary>
        ''' Supplies no multi-value menu item for this parameter.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets the HTML help for this parameter.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' The help page adds three remarks covering expression post-processing, accepted input
            ' formats and failed conversions.
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "Complex parameter"
            html.Description = "Represents a collection of complex numbers. Complex parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "contact@plugin-support.example"
            html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " & _
                           "Note that expressions can result in invalid numbers. <BR> " & Global_Proc.lf & _
                           "If the result of an expression is not a valid complex number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", _
                           GH_HtmlFormatterPalette.Black, _
                           GH_HtmlFormatterPalette.White)
            html.AddRemark("Complex parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            Return html.HtmlFormat()
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Returns the same fixed GUID on every call, so all instances of this class share
                ' one identity.
                Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
            End Get
        End Property

    End Class
End Namespace
