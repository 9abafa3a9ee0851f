' Defines the Complex parameter, which holds complex numbers and supports the base expression
' machinery. It converts between GH_ComplexNumber and GH_Variant in both directions for that
' machinery. Values are not picked in the viewport; both prompt functions always return cancel.
' Instead, the menu offers a single-value text box. As the user types, the text is test-parsed
' through a throwaway goo proxy to colour it red or normal. On Enter, the persistent data is
' replaced with the parsed value, autosave is triggered and the solution is expired. The help text
' is in Chinese.
Imports System
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML

Imports System.Drawing
Imports System.Windows.Forms


Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Complex
    Inherits GH_ExpressionParam(Of GH_ComplexNumber)

    Public Sub New()
      MyBase.New("复数", "C", "包含一组复数", "参数", "初始")
    End Sub
    Protected Overrides Function InstantiateT() As GH_ComplexNumber
      Return New GH_ComplexNumber
    End Function
    ''' <summary>
    ''' Always cancel; values come from the menu text box instead of the viewport.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ComplexNumber) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_ComplexNumber)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Wraps the complex value in a variant so that expressions can work on it.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As GH_ComplexNumber) As GH_Variant
      Return New GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Complex, real and integer variants convert back; real and integer values get a zero
    ''' imaginary part. Nothing, or any other variant type, yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_ComplexNumber
      If var Is Nothing Then Return Nothing
      If var.Type = GH_VariantType.complex Then Return New GH_ComplexNumber(var._Complex)
      ' For example, a double variant of 2.5 becomes 2.5 + 0i, and an int variant of 3 becomes 3 +
      ' 0i.
      If var.Type = GH_VariantType.double Then Return New GH_ComplexNumber(New Complex(var._Double, 0.0))
      If var.Type = GH_VariantType.int Then Return New GH_ComplexNumber(New Complex(var._Int, 0.0))

      Return Nothing
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ComplexNumber
      ' Only a raw Complex is wrapped; other input gets Nothing here.
      If TypeOf (data) Is Complex Then Return New GH_ComplexNumber(CType(data, Complex))

      Return Nothing
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Combines the secondary group flag with the dropdown flag.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Complex_24x24
      End Get
    End Property
    ''' <summary>
    ''' The text box starts with the current value only when there is exactly one persistent item;
    ''' with none or several it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem("设置一个 " & Me.TypeName) 'Single Value

      Dim value As String = ""
      If (Me.PersistentDataCount = 1) Then
        Dim data As GH_ComplexNumber = PersistentData.FirstItem(False)
        If (data IsNot Nothing) Then value = data.ToString()
      End If

      ' Wires the Enter and Escape handler and the live validation handler to the text box, which
      ' is added with a width of 200.
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, value, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SingleDoubleValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_SingleComplexValueTextChanged), True, 200, True)

      Return item
    End Function
    ''' <summary>
    ''' Validates on each change without storing anything: empty text counts as valid, and text that
    ''' the proxy cannot parse turns red.
    ''' </summary>
    Protected Sub Menu_SingleComplexValueTextChanged(sender As GH_MenuTextBox, text As String)
      If (text.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim tmp As IGH_GooProxy = New GH_ComplexNumber().EmitProxy
        If (tmp.FromString(text)) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    ''' <summary>
    ''' On Enter, undo is recorded first and the data is cleared. A parse is then tried, so empty or
    ''' invalid text leaves the parameter with no persistent data.
    ''' </summary>
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          RecordPersistentDataEvent("Set complex")

          e.Handled = True
          PersistentData.Clear()
          Dim str As String = sender.Text
          If (str.Length > 0) Then
            Dim tmp As IGH_GooProxy = New GH_ComplexNumber().EmitProxy
            ' The parsed value is duplicated so that the stored item is separate from the proxy's
            ' owner object.
            If (tmp.FromString(str)) Then PersistentData.Append(CType(tmp.ProxyOwner, GH_ComplexNumber).DuplicateComplex())
          End If
          ' ModifierKeys is compared for equality, so the whole menu closes only when Shift alone
          ' or Control alone is held.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          Me.TriggerAutoSave()

          ' Autosave runs before the solution is expired, so the stored change is saved even if
          ' the recompute fails.
          ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
    ''' <summary>
    ''' Returns Nothing, so no multi-value menu item is offered.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Nothing
    End Function

    ''' <summary>
    ''' Builds the help page from a description and three remarks in black on white.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
         .Title = "复数 参数",
         .Description = "表示复数的集合。 " & vbLf & "复数 组件能够存储持久数据。您可以通过参数右键菜单设置持久记录（内化数据）。",
         .ContactURI = "https://forum.example/"
         }
      html.AddRemark("通过此参数的值可在参数右键菜单中设置自定义表达式进行后处理。" &
                     "注意表达式可能返回无效数值。 <BR> " & Environment.NewLine &
                     "若表达式的结果不是有效复数，对应的数据项将被设为 #NaN，但不会从数据集中移除，以避免后续列表长度不匹配。",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("复数参数支持多种数据格式：遇到数值数据（整数或浮点）时可精确转换；遇到字符串时则进行文本求值。",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。",
                     GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function

    ''' <summary>
    ''' The type identifier is a fixed literal and must not change.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
      End Get
    End Property
  End Class
End Namespace
