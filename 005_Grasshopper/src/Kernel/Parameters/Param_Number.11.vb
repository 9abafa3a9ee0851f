' Stores floating-point numbers in an expression-capable parameter. Boxed Double and Integer
' values are wrapped directly, and GH_Variant conversions in both directions let the base evaluate
' expressions on stored values. An optional angle mode adds state: AngleParameter must be set for
' the degrees menu item, the degrees state tag and the saved UseDegrees flag to appear. UseDegrees
' itself rewrites the description between radian and degree wording. A context-menu text box
' replaces the persistent data with the parsed value on Enter and recomputes the solution.
#Region "Namespaces"
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports Rhino.Geometry

Imports Grasshopper.Getters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
#End Region

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Component parameter that holds scientific-notation number data.
    ''' </summary>
    Public Class Param_Number
        Inherits GH_ExpressionParam(Of GH_Number)


        ''' <summary>
        ''' Initializes a new instance of the number parameter class.
        ''' </summary>
        Public Sub New()
            MyBase.New("数字", "Num", "包含一组浮点数字", "Params", "Primitive")
        End Sub

        Protected Overrides Function InstantiateT() As GH_Number
            Return New GH_Number()
        End Function
        ''' <summary>
        ''' Only boxed Double and Integer values are wrapped here; for example, a boxed Integer 3
        ''' becomes the number 3. Strings and all other types yield Nothing from this method.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Number
            If TypeOf data Is Double Then Return New GH_Number(DirectCast(data, Double))
            If TypeOf data Is Integer Then Return New GH_Number(DirectCast(data, Integer))

            Return Nothing
        End Function

        ''' <summary>
        ''' Numbers cannot be picked in the viewport, so both prompts report cancel and leave their
        ''' argument untouched.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' A Nothing item maps to an empty variant; otherwise the stored double is passed in.
        ''' </summary>
        Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
            If T Is Nothing Then Return New GH_Variant()
            Return New GH_Variant(T.Value)
        End Function
        ''' <summary>
        ''' Only double and int variants convert back, so an int variant 5 gives the number 5. Any
        ''' other variant type yields Nothing.
        ''' </summary>
        Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Number
            Select Case var.Type
                Case GH_VariantType.[double] : Return New GH_Number(var._Double)
                Case GH_VariantType.int : Return New GH_Number(var._Int)
            End Select
            Return Nothing
        End Function


#Region "Internals"
        ''' <summary>
        ''' Angle mode is off by default. No code in this class converts values between radians and
        ''' degrees; the flags only affect description text, the state tag, the menu and saved data.
        ''' </summary>
        Private m_angleParameter As Boolean = False
        Private m_useDegrees As Boolean = False
        ''' <summary>
        ''' Determines whether the current parameter is an angle parameter.
        ''' </summary>
        Public Property AngleParameter() As Boolean
            Get
                Return Me.m_angleParameter
            End Get
            Set(value As Boolean)
                Me.m_angleParameter = value
            End Set
        End Property
        Public Property UseDegrees() As Boolean
            Get
                Return Me.m_useDegrees
            End Get
            Set(value As Boolean)
                ' The early return prevents a repeated replacement. Setting false twice would
                ' otherwise turn "弧度" into "弧弧度", because replacing "度" with "弧度" also matches
                ' inside "弧度" itself.
                If Me.m_useDegrees = value Then Return
                Me.m_useDegrees = value

                If value Then
                    ' String.Replace is case-sensitive, so the lowercase and capitalised English
                    ' forms need separate calls.
                    Me.Description = Me.Description.Replace("radians", "degrees")
                    Me.Description = Me.Description.Replace("Radians", "Degrees")
                    Me.Description = Me.Description.Replace("弧度", "度")
                Else
                    Me.Description = Me.Description.Replace("degrees", "radians")
                    Me.Description = Me.Description.Replace("Degrees", "Radians")
                    Me.Description = Me.Description.Replace("度", "弧度")
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property StateTags() As GH_StateTagList
            Get
                ' Starts from the base tags and appends the degrees tag only when the parameter is
                ' an angle parameter with degrees on.
                Dim list As GH_StateTagList = MyBase.StateTags

                If Me.AngleParameter AndAlso Me.UseDegrees Then
                    Dim tag As New GH_StateTag_Degrees()
                    list.Add(tag)
                End If

                Return list
            End Get
        End Property
#End Region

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


        Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
            MyBase.AppendAdditionalMenuItems(menu)

            ' The degrees item exists only for angle parameters. Its check mark mirrors
            ' UseDegrees, and it is repositioned relative to the Simplify, Graft, Flatten and
            ' Reverse items.
            If Me.AngleParameter Then
                Dim degreesItem As ToolStripMenuItem = Menu_AppendItem(menu, "度(&D)", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees)
                Menu_MoveItem(degreesItem, "简化(&Simplify)", "升枝(&Graft)", "摊平(&Flatten)", "倒转(&Reverse)")
            End If
        End Sub
        Private Sub Menu_DegreesClicked(sender As Object, e As EventArgs)
            ' The undo record is taken before the flag flips, and its label names the mode being
            ' switched to. ExpireSolution then triggers a new solution with the new setting.
            If Me.UseDegrees Then
                Me.RecordUndoEvent("使用弧度")
            Else
                Me.RecordUndoEvent("使用度")
            End If

            Me.UseDegrees = Not Me.UseDegrees
            Me.ExpireSolution(True)
        End Sub

        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim str As String = ""
            ' The box is pre-filled only when exactly one persistent value exists. With zero or
            ' several values it starts empty.
            If Me.PersistentDataCount = 1 Then
                Dim first As GH_Number = PersistentData.FirstItem(False)
                If first IsNot Nothing Then str = first.ToString()
            End If
            Dim item As New ToolStripMenuItem(String.Format("设置一个{0}(&S)", TypeName))
            Dim box As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(item.DropDown, str, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)
            Return item
        End Function
        Protected Sub Menu_SingleDoubleValueTextChanged(sender As GH_MenuTextBox, text As String)
            ' Only recolours the box as the user types and never changes data. Empty or parseable
            ' text stays neutral, and anything else turns red.
            If text.Length = 0 Then
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText : Return
            End If

            Dim input As String = text
            Dim number As Double = 0.0
            If GH_Convert.ToDouble(input, number, GH_Conversion.Secondary) Then
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
            Else
                DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
            End If
        End Sub
        Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter
                    Dim text As String = sender.Text
                    ' The typed text is rewritten for display and written back into the box before
                    ' it is parsed.
                    text = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(text)
                    sender.Text = text
                    e.Handled = True

                    ' Persistent data is cleared first, so unparseable text leaves no persistent
                    ' values rather than the old ones.
                    Me.PersistentData.Clear()

                    Dim val As Double
                    If GH_Convert.ToDouble(text, val, GH_Conversion.Secondary) Then
                        Me.PersistentData.Append(New GH_Number(val))
                    End If

                    ' The change event and expiry happen even when nothing was appended.
                    Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
                    ' Because these are equality tests, only Shift alone or Control alone closes
                    ' the whole menu. With both held, or neither, the menu stays open.
                    If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
                        sender.CloseEntireMenuStructure()
                    End If
                    Me.ExpireSolution(True)
                Case Keys.Escape : sender.CloseEntireMenuStructure()
            End Select
        End Sub
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Menu_CreateMultilineTextEditItem()
        End Function

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "双精（Double）参数"
            html.Description = "表示一组双精度浮点值（与2没有任何关系）。双精参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
            html.ContactURI = "support@plugin.example"

            html.AddRemark("通过此参数的值可以通过在参数菜单中设置自定义表达式字符串由任何表达式进行后处理。 请注意，表达式可能导致无效数字（例如，对数和负数的平方根）。<BR>" & Environment.NewLine & "若表达式的结果不是有效的数字，则相应的数据项将被设置为零，并向该参数添加警告，但不会从数据集中删除，以避免列表行不匹配。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("双精参数接受多种格式的数据。当面对数字数据（整数型和浮点型）时，都会进行精确的转换。当遇到字串时，会进行文字评估。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
            End Get
        End Property
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            ' The flag is written only for angle parameters; otherwise the key is absent and Read
            ' treats it as false.
            If Me.AngleParameter Then writer.SetBoolean("UseDegrees", Me.UseDegrees)

            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(reader As GH_IReader) As Boolean
            ' The field is reset before reading, so a missing key means radians. It is set
            ' directly rather than through UseDegrees, so loading does not rewrite Description.
            Me.m_useDegrees = False
            reader.TryGetBoolean("UseDegrees", Me.m_useDegrees)
            Return MyBase.Read(reader)
        End Function
    End Class
End Namespace
