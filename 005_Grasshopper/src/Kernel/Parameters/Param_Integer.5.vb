' Holds whole numbers as GH_Integer items and converts them to and from expression variants. It
' can also map chosen integers to display names. Names registered with AddNamedValue are used in
' three places. The context menu replaces the standard value entries with one checkable item per
' name. Clicking an item writes that value as the only persistent datum and re-solves.
' VolatileDataDescription swaps matching numbers in the description text for their names. Typed
' entry uses a menu text box that turns red while the input will not convert and commits on Enter;
' viewport prompting always cancels.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports GH_IO
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq
Imports Grasshopper.Special

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Integer
    Inherits GH_ExpressionParam(Of GH_Integer)

    '''<summary>
    ''' Initializes a new instance of the Param_Integer class.
    '''</summary>
    Public Sub New()
      MyBase.New("整数", "Int", "包含一组整数数值", "Params", "Primitive")
    End Sub

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Integer_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Supplies a fresh, empty item of the stored type whenever the base class needs one.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Integer
      Return New GH_Integer()
    End Function

    ''' <summary>
    ''' Only a boxed Integer is wrapped here; every other input, including Double and String,
    ''' returns Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Integer
      If TypeOf data Is Integer Then
        Return New GH_Integer(DirectCast(data, Integer))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Both prompt overrides cancel straight away, so values can't be picked interactively; data
    ''' comes from wires or from the menu text items below.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Integer) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Integer)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' A null item becomes an empty variant rather than Nothing, so the expression side always
    ''' receives a variant object.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Integer) As GH_Variant
      If T Is Nothing Then Return New GH_Variant
      Return New GH_Variant(T.Value)
    End Function

    ''' <summary>
    ''' Int variants are copied as they are. Double variants go through Convert.ToInt32, which
    ''' rounds halves to even (2.5 gives 2, 3.5 gives 4) and throws OverflowException outside the
    ''' Int32 range. Every other variant type yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Integer

      If var Is Nothing Then Return Nothing
      If var.Type = GH_VariantType.int Then
        Return New GH_Integer(var._Int)
      ElseIf var.Type = GH_VariantType.double Then
        Return New GH_Integer(Convert.ToInt32(var._Double))
      Else
        Return Nothing
      End If

    End Function

    ''' <summary>
    ''' A simple internal struct to bind names to values.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(ByVal name As String, ByVal value As Integer)

        Me.Name = name
        Me.Value = value
      End Sub
      Public Name As String
      Public Value As Integer
    End Structure


    ''' <summary>
    ''' Without named values the base menu is used unchanged. With them, a custom menu is built:
    ''' wire and data-shape items first, then the name list between two separators, then the
    ''' persistent-data and expression items.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)

      If Not HasNamedValues Then
        MyBase.AppendAdditionalMenuItems(menu)
        Return
      End If

      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      Menu_AppendReverseParameter(menu)
      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)
      Menu_AppendSeparator(menu)

      ' Output parameters still get both separators but no name items.
      If Kind = GH_ParamKind.input OrElse Kind = GH_ParamKind.floating Then

        ' One above Integer.MinValue serves as "no current value". It is replaced only when
        ' nothing is wired in and exactly one non-null persistent item exists, so only then does
        ' an item show as checked.
        Dim current_value As Integer = -2147483647
        If SourceCount = 0 Then
          If PersistentDataCount = 1 Then
            Dim presistent_first_value As GH_Integer = PersistentData.FirstItem(True)
            If presistent_first_value IsNot Nothing Then
              current_value = presistent_first_value.Value()
            End If
          End If
        End If

        For Each named_value As NamedValue In Me.m_namedValues

          ' An item is enabled only while SourceCount is 0 and checked when its value equals the
          ' current one. The Tag carries the pair so Menu_NamedValueClicked can read the value
          ' back.
          Dim mi As ToolStripMenuItem = Menu_AppendItem(menu, named_value.Name, AddressOf Menu_NamedValueClicked, SourceCount = 0, named_value.Value = current_value)
          mi.Tag = named_value
        Next
      End If
      Menu_AppendSeparator(menu)

      Menu_AppendDestroyPersistent(menu)
      Menu_AppendInternaliseData(menu)
      Menu_AppendExtractParameter(menu)

      Menu_AppendExpression(menu)
    End Sub

    ''' <summary>
    ''' Ignores senders whose Tag is not a NamedValue. The undo record is taken before the data is
    ''' cleared, so undo restores the previous values. The data is then replaced by the single named
    ''' value and the solution expires.
    ''' </summary>
    Private Sub Menu_NamedValueClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim mi As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If mi Is Nothing Then Return
      If mi.Tag Is Nothing Then Return
      If Not (TypeOf mi.Tag Is NamedValue) Then Return

      Dim val As NamedValue = CType(mi.Tag, NamedValue)
      RecordUndoEvent("设置: " & val.Name)
      PersistentData.Clear()
      PersistentData.Append(New GH_Integer(val.Value))
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The text box is pre-filled only when exactly one persistent item exists; with zero or
    ''' several items it starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim text As String = ""
      If Me.PersistentDataCount = 1 Then
        Dim iv As GH_Integer = Me.PersistentData.FirstItem(False)
        If iv IsNot Nothing Then text = iv.ToString
      End If

      Dim item As New ToolStripMenuItem(String.Format("设置一个{0}(&S)", TypeName))
      Dim box As ToolStripTextBox = Menu_AppendTextItem(item.DropDown, text, AddressOf MenuSingleIntegerValueKeyDown, AddressOf MenuSingleIntegerValueTextChanged, True, 200, True)
      Return item
    End Function

    ''' <summary>
    ''' Validates as the user types and changes no data. Empty text keeps the normal colour;
    ''' otherwise the box turns red when GH_Convert's secondary conversion fails, for example on
    ''' "abc".
    ''' </summary>
    Private Sub MenuSingleIntegerValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim t As String = text
        Dim i As Integer = 0
        If GH_Convert.ToInt32(t, i, GH_Conversion.Secondary) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    ''' <summary>
    ''' On Enter the text is first rewritten by the expression syntax writer and shown back in the
    ''' box, then converted. Persistent data is cleared before converting, so text that won't
    ''' convert leaves the parameter empty. Holding Shift or Control closes the whole menu, and the
    ''' solution expires in both cases. Escape closes the menu and leaves the data unchanged.
    ''' </summary>
    Private Sub MenuSingleIntegerValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim txt As String = sender.Text
          txt = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(txt)
          sender.Text = txt
          e.Handled = True

          PersistentData.Clear()
          Dim tmp_value As Integer
          If GH_Convert.ToInt32(txt, tmp_value, GH_Conversion.Secondary) Then
            PersistentData.Append(New GH_Integer(tmp_value))
          End If

          OnObjectChanged(GH_ObjectEventType.PersistentData)
          If (System.Windows.Forms.Control.ModifierKeys = Keys.Shift) OrElse (System.Windows.Forms.Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Splits the base description on CR and LF with empty entries removed, so blank lines
    ''' disappear. Each line that parses entirely as an integer is replaced by the first name with
    ''' that value. With ("Left", 0), a line "0" becomes "Left", while "0.5" or "{0} 0" stays as it
    ''' is.
    ''' </summary>
    Protected Overrides Function VolatileDataDescription() As String

      Dim desc As String = MyBase.VolatileDataDescription()
      If Me.HasNamedValues AndAlso Not String.IsNullOrWhiteSpace(desc) Then
        Dim d() As String = desc.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)


        For i As Integer = 0 To d.Length() - 1

          Dim tmp_value As Integer = 0
          If Integer.TryParse(d(i), tmp_value) Then

            For Each named_value As NamedValue In Me.m_namedValues

              If named_value.Value = tmp_value Then
                d(i) = named_value.Name
                Exit For
              End If
            Next
          End If
        Next
        desc = String.Join(Environment.NewLine, d)
      End If

      Return desc
    End Function

    ''' <summary>
    ''' 帮助页面内容
    ''' </summary>
    ''' <returns></returns>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      html.Title = "整数（Integer）参数"
      html.Description = "表示一组整数数值。整数参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
      html.ContactURI = "developer@vendor.example"
      html.AddRemark("通过在参数菜单中设置自定义表达式字符串，可以使任何表达式对该参数传递的整数值进行后处理。请注意，表达式可能导致无效数字(例如，对数和负数的平方根)。 <BR> " & Environment.NewLine & "若表达式的结果不是有效的数字，则相应的数据项将被设置为零，并向该参数添加警告，但不会从数据集中删除，以避免列表行不匹配。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("整数参数接受多种格式的数据。当面对数字数据（整数型和浮点型）时，都会进行舍入转换。当遇到字串时，会进行文字评估。全部浮点输入都将舍入到最接近的整数值。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()

    End Function

#Region "Named values"

    ''' <summary>
    ''' Stays Nothing until the first AddNamedValue call. ClearNamedValues sets it back to Nothing,
    ''' which HasNamedValues treats the same as an empty list.
    ''' </summary>
    Private m_namedValues As List(Of NamedValue)

    ''' <summary>
    ''' Names are unique regardless of case. Entries whose name matches are removed from the back,
    ''' so RemoveAt never skips an index, and the new pair is appended. Re-adding "left" after
    ''' "Left" therefore moves it to the end of the menu. Two names may share a value; the
    ''' description then shows the earlier one.
    ''' </summary>
    Public Sub AddNamedValue(ByVal name As String, ByVal value As Integer)

      If (m_namedValues Is Nothing) Then
        m_namedValues = New List(Of NamedValue)()
      End If

      For i As Integer = m_namedValues.Count() - 1 To 0 Step -1

        Dim nv As NamedValue = m_namedValues(i)

        If nv.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
          m_namedValues.RemoveAt(i)
        End If
      Next

      m_namedValues.Add(New NamedValue(name, value))
    End Sub

    Public Sub ClearNamedValues()

      m_namedValues = Nothing
    End Sub

    Public ReadOnly Property HasNamedValues() As Boolean
      Get
        If (Me.m_namedValues Is Nothing) Then
          Return False
        End If

        Return (Me.m_namedValues.Count() > 0)
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Fixed identifier returned by every instance of this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2E3AB970-8545-46bb-836C-1C11E5610BCE}")
      End Get
    End Property

  End Class

End Namespace
