' Holds floating-point numbers, with expression support inherited from GH_ExpressionParam.
' PreferredCast accepts only boxed Double and Integer values. ConvertT2Var and ConvertVar2T
' translate between GH_Number and GH_Variant for expression evaluation. When AngleParameter is
' set, a degrees toggle appears in the menu, a degrees state tag can be shown, and UseDegrees is
' saved. A single-value menu entry validates text as it is typed and commits it to persistent data
' when Return is pressed, then expires the solution. Read restores UseDegrees directly into its
' field, bypassing the setter.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents the Grasshopper 'Number Parameter'.
  ''' </summary>
  Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

    #Region "Constructor"

    ''' <summary>
    ''' Initializes a new instance of the Number parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New("数值", "Num", "包含一组浮点数字", "Params", "Primitive")
    End Sub

    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      ' Only boxed Double or Integer values are converted here. Every other type, including
      ' strings and Nothing, returns Nothing.
      If TypeOf data Is Double Then Return New GH_Number(DirectCast(data, Double))
      If TypeOf data Is Integer Then Return New GH_Number(DirectCast(data, Integer))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      ' Both prompt overrides return cancel unconditionally, so there is no interactive picking
      ' for numbers.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function ConvertT2Var(ByVal T As GH_Number) As GH_Variant
      ' Nothing maps to an empty GH_Variant rather than Nothing, so the expression side always
      ' receives a variant.
      If (T Is Nothing) Then Return New GH_Variant()
      Return New GH_Variant(T.Value)
    End Function

    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Number
      ' Only int and double variants convert back; any other variant type yields Nothing. For
      ' example, an int variant of 3 becomes GH_Number(3.0).
      Select Case (var.Type)
        Case GH_VariantType.int : Return New GH_Number(var._Int)
        Case GH_VariantType.double : Return New GH_Number(var._Double)
      End Select
      Return Nothing
    End Function

    #End Region

    #Region "Additional Properties"

    ''' <summary>
    ''' Gets or sets the Angle Parameter setting for this instance.
    ''' </summary>
    Public Property AngleParameter() As Boolean
      Get
        Return Me.m_angleParameter
      End Get
      Set(ByVal value As Boolean)
        Me.m_angleParameter = value
      End Set
    End Property
    ''' <summary>
    ''' Stays False unless it is set. This flag gates the degrees menu item, the degrees state tag,
    ''' and whether UseDegrees is written out.
    ''' </summary>
    Private m_angleParameter As Boolean = False

    ''' <summary>
    ''' Gets or sets the Degrees Mode for this instance.
    ''' Changing this option will also change the documentation of the Parameter.
    ''' </summary>
    Public Property UseDegrees() As Boolean
      Get
        Return Me.m_useDegrees
      End Get
      Set(ByVal value As Boolean)
        ' Description is rewritten only when the value actually changes, so assigning the same
        ' value twice does not apply the replacements again.
        If (Me.m_useDegrees <> value) Then
          Me.m_useDegrees = value
          If (value) Then
            ' replace "radians" with "degrees" in the documentation:
            Description = Description.Replace("radians", "degrees")
            Description = Description.Replace("Radians", "Degrees")
            Description = Description.Replace("度", "弧度")
          Else
            ' replace "degrees" with "radians" in the documentation:
            Description = Description.Replace("degrees", "radians")
            Description = Description.Replace("Degrees", "Radians")
            Description = Description.Replace("弧度", "度")
          End If
        End If
      End Set
    End Property
    ''' <summary>
    ''' Read assigns this field directly, so loading a file leaves Description untouched.
    ''' </summary>
    Private m_useDegrees As Boolean = False

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim list As GH_StateTagList = MyBase.StateTags
        ' The tag is added only when both flags are True. UseDegrees on its own, with
        ' AngleParameter False, adds nothing.
        If (Me.AngleParameter AndAlso Me.UseDegrees) Then
          Dim tagDeg As IGH_StateTag = New GH_StateTag_Degrees()
          list.Add(tagDeg)
        End If
        Return list
      End Get
    End Property

    #End Region

    #Region "UI methods"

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

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      If (Me.AngleParameter) Then
        ' Appends a checkable item whose checked state mirrors UseDegrees, then repositions it
        ' relative to the named standard items.
        GH_DocumentObject.Menu_MoveItem( _
            GH_DocumentObject.Menu_AppendItem(menu, "弧度(&D)", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees), _
            New String() {"简化(&Simplify)", "Graft", "Flatten", "Reverse"})
      End If
    End Sub

    ''' <summary>
    ''' The undo record is taken before the toggle so that it captures the prior mode, and its label
    ''' depends on the current mode. ExpireSolution(True) afterwards triggers a recompute.
    ''' </summary>
    Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Me.UseDegrees) Then
        RecordUndoEvent("使用弧度")
      Else
        RecordUndoEvent("使用度")
      End If
      Me.UseDegrees = Not Me.UseDegrees
      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim strVal As String = ""
      ' The text box is prefilled only when exactly one persistent item exists; in every other
      ' case it starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim pItem As GH_Number = Me.PersistentData.FirstItem(False)
        If (pItem IsNot Nothing) Then strVal = pItem.ToString
      End If
      Dim item As New ToolStripMenuItem(String.Format("设置{0}(&S)", Me.TypeName))
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, strVal, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)
      Return item
    End Function

    Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      If (text.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim sText As String = text
        Dim dbl As Double = 0
        If (GH_Convert.ToDouble(sText, dbl, GH_Conversion.Secondary)) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub

    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        ' The text is rewritten for the GUI and written back to the box. Persistent data is then
        ' cleared before parsing, so empty or unparsable text leaves the parameter with no
        ' persistent data. Valid text such as "2.5" leaves a single GH_Number(2.5).
        ' OnObjectChanged and ExpireSolution run in both cases.
        Case Keys.Return
          Dim text As String = sender.Text
          text = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(text)
          sender.Text = text
          e.Handled = True
          Me.PersistentData.Clear()
          Dim dbl As Double
          If (GH_Convert.ToDouble(text, dbl, GH_Conversion.Secondary)) Then
            Me.PersistentData.Append(New GH_Number(dbl))
          End If
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Uses an equality test, so only Shift alone or Control alone closes the menu; Shift and
          ' Control held together does not.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)
        Case Keys.Escape
          ' Escape closes the menu without touching persistent data.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CreateMultilineTextEditItem()
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {.Title = "双精(Double)参数", .Description = "表示一组双精度浮点值(与2没有任何关系)。双精参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。", .ContactURI = "https://support.example/"}
      html.AddRemark("通过此参数的值可以通过在参数菜单中设置自订表达式字符串由任何表达式进行后处理。请注意，表达式可能导致无效数字(例如，对数和负数的平方根)。<BR>" & Environment.NewLine & "若表达式的结果不是有效的数字，则相应的数据项将被设置为零，并向该参数添加警告，但不会被从数据集中移除，以免列表行不匹配。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("双精参数接受多种格式的数据。当面对数字数据(整数型和浮点型)时，都会进行精确的转换。当遇到字串时，会进行文字评估。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function

    #End Region

    #Region "Object Overrides"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' UseDegrees is written only for angle parameters; otherwise the key is absent.
      If (Me.AngleParameter) Then
        writer.SetBoolean("UseDegrees", Me.UseDegrees)
      End If
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reset to False before TryGetBoolean, so a file without the key loads with UseDegrees False
      ' rather than keeping the previous state.
      Me.m_useDegrees = False
      reader.TryGetBoolean("UseDegrees", Me.m_useDegrees)
      Return MyBase.Read(reader)
    End Function

    #End Region

  End Class
End Namespace
