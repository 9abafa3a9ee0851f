' Holds complex numbers and supports expressions by converting each value to and from a
' GH_Variant. The menu offers a text box for one value: as the text changes it turns red when the
' text cannot be parsed, Return commits, and Escape closes the menu.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports GH_IO.Serialization
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters

  <ParameterAutocomplete(GH_ParameterSide.Input, "{63D12974-2915-4ccf-AC26-5D566C3BAC92}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{1F384257-B26B-4160-A6D3-1DCD89B64ACD}")>
  Public Class Param_Complex : Inherits GH_ExpressionParam(Of GH_ComplexNumber)

#Region "Constructors"

    Public Sub New()
      MyBase.New("Complex", "C", "Contains a collection of complex numbers", "Params", "Primitive")
    End Sub

#End Region

    Protected Overrides Function InstantiateT() As GH_ComplexNumber
      Return New GH_ComplexNumber()
    End Function

#Region "Prompt Methods"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ComplexNumber) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_ComplexNumber)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

    Protected Overrides Function ConvertT2Var(T As GH_ComplexNumber) As GH_Variant
      Return New GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Only complex variants convert back; Nothing or a variant of any other type yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_ComplexNumber
      If (var Is Nothing) Then Return Nothing
      If (var.Type = GH_VariantType.complex) Then
        Return New GH_ComplexNumber(var._Complex)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Wraps only Types.Complex values and returns Nothing for anything else.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ComplexNumber
      If (TypeOf data Is Types.Complex) Then
        Return New GH_ComplexNumber(CType(data, Types.Complex))
      End If
      Return Nothing
    End Function

#Region "UI Methods"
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

    ''' <summary>
    ''' The box is pre-filled only when exactly one persistent value exists; otherwise it starts
    ''' empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim text As String = ""
      If Me.PersistentDataCount = 1 Then
        Dim d As GH_ComplexNumber = Me.PersistentData.FirstItem(False)
        If d IsNot Nothing Then
          text = d.ToString
        End If
      End If

      Dim item As New ToolStripMenuItem($"Set {TypeName}")
      Menu_AppendTextItem(item.DropDown, text, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleComplexValueTextChanged, True, 200, True)
      Return item
    End Function
    ''' <summary>
    ''' Empty text counts as valid because committing empty text just clears the data; other text is
    ''' test-parsed into a fresh throwaway number on each change.
    ''' </summary>
    Protected Sub Menu_SingleComplexValueTextChanged(sender As GH_MenuTextBox, text As String)
      If (text.Length = 0) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        If (New GH_ComplexNumber().EmitProxy.FromString(text)) Then
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Else
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
        End If
      End If
    End Sub
    ''' <summary>
    ''' On Return, the undo record is taken and the data cleared before parsing, so empty or
    ''' unparsable text leaves the parameter with no persistent value; the save trigger and
    ''' recompute run in every case.
    ''' </summary>
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Return
          Me.RecordPersistentDataEvent("Set complex")
          e.Handled = True
          Me.PersistentData.Clear()
          Dim text As String = sender.Text

          If text.Length > 0 Then
            Dim goo As IGH_GooProxy = New GH_ComplexNumber().EmitProxy()
            If goo.FromString(text) Then
              ' The parsed value is read from the proxy's owner and duplicated before it is
              ' stored.
              Me.PersistentData.Append(CType(goo.ProxyOwner, GH_ComplexNumber).DuplicateComplex)
            End If
          End If
          ' The test uses exact equality, so Shift or Control alone closes the whole menu, while
          ' both held together, or neither, leaves it open.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          Me.TriggerAutoSave()
          Me.ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()

      End Select
    End Sub
    ''' <summary>
    ''' Returning Nothing supplies no multi-value entry for this type.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Nothing
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String


      Dim html As New GH_HtmlFormatter(Me) With {
                .Title = "Complex parameter",
                .Description = "Represents a collection of complex numbers. Complex parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
                .ContactURI = "https://discourse.teltera.com/"
            }

      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers. <BR> " & System.Environment.NewLine & "If the result of an expression is not a valid complex number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Complex parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)


      Return html.HtmlFormat()
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
      End Get
    End Property

  End Class
End Namespace
