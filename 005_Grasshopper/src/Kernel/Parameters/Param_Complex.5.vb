' Defines a parameter that holds complex numbers and plugs them into the expression parameter base
' through two converters: one wraps a complex value in a variant and one turns a complex variant
' back into a complex number. Raw incoming data is cast only when it is already a Complex.
' Interactive prompts always cancel, so users set a persistent value through a text box in the
' context menu instead. The text box checks its input on every keystroke by parsing it into a
' throwaway complex number. On Return it records an undo event, replaces the persistent data,
' autosaves and expires the solution, in that order.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Represents a parameter that hosts a set of Complex number objects.
    ''' </summary>
    Public Class Param_Complex
        Inherits GH_ExpressionParam(Of GH_ComplexNumber)

        ''' <summary>
        ''' Creates a new instance of Param_Complex.
        ''' </summary>
        Public Sub New()
            MyBase.New("复数", "C", "包含一组复数数值", "Params", "Primitive")
        End Sub

        ''' <summary>
        ''' Creates a new Goo wrapper for the specified instance.
        ''' </summary>
        Protected Overrides Function InstantiateT() As GH_ComplexNumber
            Return New GH_ComplexNumber()
        End Function

        ''' <summary>
        ''' Prompts user for some input data.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_ComplexNumber) As GH_GetterResult
            ' The prompt is refused outright, so the value argument is never assigned.
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Prompts user for some input data.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_ComplexNumber)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Translates native data to Variant.
        ''' </summary>
        Protected Overrides Function ConvertT2Var(T As GH_ComplexNumber) As GH_Variant
            ' A null item gives a null variant, so missing entries stay missing instead of
            ' becoming zero.
            If T Is Nothing Then Return Nothing

            Return New GH_Variant(T.Value)
        End Function

        ''' <summary>
        ''' Translates Variant data to native.
        ''' </summary>
        Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_ComplexNumber
            If var Is Nothing Then Return Nothing

            ' Only complex variants map back to a complex number; an expression that yields any
            ' other variant type gives Nothing for that item.
            If var.Type = GH_VariantType.complex Then
                Return New GH_ComplexNumber(var._Complex)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Preferred cast for raw (as yet unknown) data.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_ComplexNumber
            ' Only values that are already Complex get this direct cast; anything else gives
            ' Nothing here.
            If TypeOf data Is Complex Then Return New GH_ComplexNumber(DirectCast(data, Complex))
            Return Nothing
        End Function

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' The two exposure flags are combined with a bitwise Or, so both apply at once.
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Complex_24x24
            End Get
        End Property

        Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
            Dim text As String = ""
            ' The box is pre-filled only when exactly one persistent item exists; with zero or two
            ' items it opens empty.
            If Me.PersistentDataCount = 1 Then
                Dim val As GH_ComplexNumber = Me.PersistentData.FirstItem(False)
                If val IsNot Nothing Then text = val.ToString()
            End If

            Dim item As System.Windows.Forms.ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem(String.Format("设置{0}(&S)", Me.TypeName))
            ' Return and Escape are handled by the key-down handler, while every text change is
            ' checked by the complex text handler.
            Dim textBox As System.Windows.Forms.ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(item.DropDown, text, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SingleDoubleValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Me.Menu_SingleComplexValueTextChanged), True, 200, True)
            Return item
        End Function

        Protected Sub Menu_SingleComplexValueTextChanged(sender As GH_MenuTextBox, text As String)
            ' An empty box counts as valid and stays in the normal colour, because pressing Return
            ' with empty text just clears the data.
            If text.Length = 0 Then
                sender.TextBoxItem.ForeColor = System.Drawing.SystemColors.WindowText
            Else
                Dim val As GH_ComplexNumber = New GH_ComplexNumber()
                ' Parsing goes through the goo proxy of a fresh instance, so the check never
                ' touches the stored data.
                Dim proxy As IGH_GooProxy = val.EmitProxy()
                If proxy.FromString(text) Then
                    sender.TextBoxItem.ForeColor = System.Drawing.SystemColors.WindowText
                Else
                    sender.TextBoxItem.ForeColor = System.Drawing.Color.Red
                End If
            End If
        End Sub

        Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As System.Windows.Forms.KeyEventArgs)
            Select Case e.KeyCode
                Case System.Windows.Forms.Keys.Return
                    ' The undo record is taken before the data is cleared, so undo restores the
                    ' earlier values.
                    Me.RecordPersistentDataEvent("设置复数")
                    e.Handled = True
                    ' The data is cleared before parsing, so text that fails to parse leaves the
                    ' parameter with no persistent data rather than the old value.
                    Me.PersistentData.Clear()
                    Dim text As String = sender.Text
                    If text.Length > 0 Then
                        Dim val As GH_ComplexNumber = New GH_ComplexNumber()
                        Dim proxy As IGH_GooProxy = val.EmitProxy()
                        If proxy.FromString(text) Then
                            ' The parsed value lives on the proxy's owner, and the value returned
                            ' by DuplicateComplex is what gets appended.
                            Me.PersistentData.Append(DirectCast(proxy.ProxyOwner, GH_ComplexNumber).DuplicateComplex())
                        End If
                    End If
                    ' Only Shift alone or Control alone closes the menu; a plain Return keeps it
                    ' open for further edits.
                    If System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Shift OrElse System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Control Then
                        sender.CloseEntireMenuStructure()
                    End If
                    Me.TriggerAutoSave()
                    ' Expiring the solution comes last, so the recompute sees the new persistent
                    ' data.
                    Me.ExpireSolution(True)
                Case System.Windows.Forms.Keys.Escape
                    ' Escape closes the menu without recording or changing any data.
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub

        Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
            ' Returns Nothing instead of a menu item for entering several values.
            Return Nothing
        End Function

        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' The help page is assembled from a title, a description and three remarks, all
            ' printed black on white.
            Dim html = New GUI.HTML.GH_HtmlFormatter(Me) With {
                .Title = "复数（Complex）参数",
                .Description = "表示一组复数数值。复数参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。",
                .ContactURI = "support@plugin.example"
            }
            html.AddRemark("通过在参数菜单中设置自定义表达式字符串，可以使任何表达式对该参数传递的值进行后处理。请注意，表达式可能导致无效数字。<BR> " & System.Environment.NewLine &
              "若表达式的结果不是有效复数，则相应的数据项将被设置为#NaN，但不会从数据集中删除，以避免列表行不匹配。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("复数参数接受多种格式的数据。当输入数字数据（整数型和浮点型）时，都会进行精确的转换。当输入字串时，会进行文字评估。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            Return html.HtmlFormat()
        End Function

        ''' <summary>
        ''' Gets the unique ID for this component. Do not change this ID after release.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{476C0CF8-BC3C-4f1c-A61A-6E91E1F8B91E}")
            End Get
        End Property
    End Class
End Namespace
