' Holds double-precision numbers as GH_Number and inherits expression post-processing from
' GH_ExpressionParam. ConvertT2Var and ConvertVar2T translate between numbers and GH_Variant so
' that the expression code can work on the values. The single-value menu item joins a text box to
' two handlers: one colours unparseable text red as it is typed, and the other, on Enter, replaces
' all persistent data with the parsed value and expires the solution. The multi-value menu item
' follows the same Enter and Escape rules, using a multi-line editor in place of the single text
' box.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Represents a Double Precision Param
    ''' </summary>
    Public Class Param_Number
        Inherits GH_ExpressionParam(Of GH_Number)

        Public Sub New()
            ' The five strings are passed in this order: name, nickname, description, category and
            ' subcategory.
            MyBase.New("Number", "Num", "Represents a collection of double precision floating point numbers", "Params", "Primitive")
            ' A new parameter starts with no expression string, so incoming values are not
            ' post-processed until the user sets one.
            m_sExpression = Nothing
        End Sub
        Protected Overrides Function InstantiateT() As GH_Number
            Return New GH_Number
        End Function
        Protected Overrides Function PreferredCast(data As Object) As GH_Number
            ' Double values are wrapped as they are, and Int32 values are widened to Double. Every
            ' other type, such as Single or Int64, returns Nothing from this method.
            If (TypeOf (data) Is Double) Then Return New GH_Number(CType(data, Double))
            If (TypeOf (data) Is Int32) Then Return New GH_Number(CType(data, Int32))
            Return Nothing
        End Function
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
            Return Nothing
        End Function
        Protected Overrides Function Prompt_Plural(ByRef value As System.Collections.Generic.List(Of GH_Number)) As GH_GetterResult
            Return Nothing
        End Function
        ''' <summary>
        ''' A Nothing number becomes an empty GH_Variant instead of causing a failure.
        ''' </summary>
        Protected Overrides Function ConvertT2Var(ByVal T As Grasshopper.Kernel.Types.GH_Number) As Expressions.GH_Variant
            If (T Is Nothing) Then Return New GH_Variant
            Return New GH_Variant(T.Value)
        End Function
        ''' <summary>
        ''' Only double and int variants turn back into numbers; for example an int variant holding
        ''' 3 becomes 3.0. Every other variant type returns Nothing.
        ''' </summary>
        Protected Overrides Function ConvertVar2T(ByVal var As Expressions.GH_Variant) As Types.GH_Number
            Select Case (var.Type)
                Case GH_VariantType.[double]
                    Return New GH_Number(var._Double)
                Case GH_VariantType.[int]
                    Return New GH_Number(CDbl(var._Int))
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Number_24x24
            End Get
        End Property

#Region "Menu handling"

        ''' <summary>
        ''' The text box is pre-filled only when there is exactly one persistent value. With zero
        ''' values, or with several, it starts empty.
        ''' </summary>
        Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
            Dim strDouble As String = ""
            If (Me.PersistentDataCount = 1) Then strDouble = Me.PersistentData.Item(0).ToString

            Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
            ' The key handler and the text-changed handler passed here are the two methods below.
            ' Together they validate the text and commit it.
            Dim box As ToolStripTextBox = GH_DocumentObject.Menu_AppendGenericTextItem(menuItem.DropDown, strDouble, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)
            Return menuItem

        End Function
        ''' <summary>
        ''' Validates the text live as it is typed. Empty text keeps the normal window text colour.
        ''' Any other text is parsed with secondary conversion and turns red if it cannot be read as
        ''' a number.
        ''' </summary>
        Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GUI.GH_MenuTextBoxCollection, ByVal text As String)
            If (text.Length = 0) Then
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
            Else
                ' Nothing is passed as the target because only the success flag matters while the
                ' user is typing.
                Dim valid As Boolean = GH_Convert.ToDouble(text, Nothing, GH_Conversion.Secondary)
                If (valid = True) Then
                    DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
                Else
                    DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
                End If
            End If
        End Sub
        ''' <summary>
        ''' Enter commits the text. Escape closes the whole menu without changing anything.
        ''' </summary>
        Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GUI.GH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
            Select Case (e.KeyCode)
                Case Keys.Enter
                    Dim text As String = sender.Text
                    ' The text is rewritten by the expression syntax writer and written back to
                    ' the box before it is parsed, so the box shows exactly the string that gets
                    ' converted.
                    text = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(text)
                    sender.Text = text

                    e.Handled = True
                    ' The persistent data is cleared before parsing. Unparseable text such as
                    ' "abc" therefore leaves the parameter with no persistent value at all, rather
                    ' than keeping the old one.
                    Me.ClearPersistentData()

                    Dim doubleValue As Double
                    If (GH_Convert.ToDouble(text, doubleValue, GH_Conversion.Secondary) = True) Then
                        Me.PersistentData.Add(New GH_Number(doubleValue))
                    End If

                    ' The whole menu closes only when exactly Shift or exactly Control is held. A
                    ' plain Enter keeps it open, and so does Shift+Control together, because that
                    ' combined value equals neither key on its own.
                    If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
                        sender.CloseEntireMenuStructure()
                    End If
                    ' Expires the solution so that the new persistent value flows downstream.
                    Me.ExpireSolution(True)
                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub

        ''' <summary>
        ''' The multi-line editor is set to GH_Number as its target type and pre-filled with every
        ''' current persistent value, one entry per value.
        ''' </summary>
        Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
            Dim textBox As GUI.GH_GenericDataMultiLineTextBox = New GUI.GH_GenericDataMultiLineTextBox
            textBox.SetTargetType(New GH_Number)
            textBox.SetValues(Me.PersistentData)
            textBox.Width = 200
            textBox.Height = 250

            Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem("Set Multiple Numbers")
            GH_DocumentObject.Menu_AppendGenericCustomItem(menuItem.DropDown, textBox, AddressOf Menu_MultiIntegerValueKeyDown, True, -1, True)
            Return menuItem
        End Function
        ''' <summary>
        ''' On Enter, all persistent data is replaced with whatever numbers the editor yields. The
        ''' modifier-key and expiry rules match the single-value handler.
        ''' </summary>
        Protected Sub Menu_MultiIntegerValueKeyDown(ByVal sender As GUI.GH_MenuCustomControlCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
            Select Case (e.KeyCode)
                Case Keys.Enter
                    Dim box As GUI.GH_GenericDataMultiLineTextBox = DirectCast(sender.Control, GUI.GH_GenericDataMultiLineTextBox)

                    Me.ClearPersistentData()
                    Me.PersistentData.AddRange(box.GetValues(Of GH_Number)())

                    If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
                        sender.CloseEntireMenuStructure()
                    End If
                    Me.ExpireSolution(True)
                Case Keys.Escape
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub
#End Region

        ''' <summary>
        ''' Fills an HTML formatter with a title, a description and remarks about expressions and
        ''' conversion, then returns the page text.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim H As GUI.HTML.GH_HtmlFormatter = New GUI.HTML.GH_HtmlFormatter(Me)
            H.Title = "Double parameter"
            H.Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). " & _
                            "Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            H.ContactURI = "author@example.com"
            H.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " & _
                        "Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Global_Proc.lf & _
                        "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", _
                    GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            H.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            H.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            Return H.HtmlFormat
        End Function

        ''' <summary>
        ''' A fixed identifier for this parameter type. Anything keyed on it depends on it staying
        ''' the same.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
            End Get
        End Property
    End Class

End Namespace
