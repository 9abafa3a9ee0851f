' Defines the integer parameter, which stores whole numbers as GH_Integer goo, converts boxed
' Integer and variant values, and can hold an optional list of named values. Named values are
' registered through AddNamedValue and kept in m_namedValues. Once present, they change three
' paths. The context menu lists them as checkable items that overwrite persistent data,
' VolatileDataDescription shows names in place of matching numbers, and the connect-source menu
' can create a value list or number slider pre-filled from them. Single-value text entry is
' checked as the user types and is committed on Enter, after which the solution is expired.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Globalization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo.Actions

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' The identifier here is the same one that Menu_AppendConnectSource turns into a
  ''' GH_NumberSlider.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Public Class Param_Integer : Inherits GH_ExpressionParam(Of GH_Integer)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the Integer parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Integer", "Int", "Contains a collection of integer numbers", "Params", "Primitive")
    End Sub
#End Region

#Region "My Properties"

    ''' <summary>
    ''' Gets the exposure of the Integer parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Integer_24x24
      End Get
    End Property

#End Region

#Region "IO"
    ''' <summary>
    ''' Instantiations are handled on the fly. This virtual method may disappear in the future.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Integer
      Return New GH_Integer()
    End Function

    ''' <summary>
    ''' Converts any (unwrapped) object to a valid Grasshopper native type.
    ''' Basic value types such as String, Integer, Single, Double and Boolean
    ''' are automatically converted. This methods try to convert custom or
    ''' unknown data to Grasshopper Goo.
    ''' </summary>
    ''' <param name="data">Object to try and convert into Grasshopper Goo.</param>
    ''' <returns>A cast to try and turn data into a Grasshopper Goo object.</returns>
    Protected Overrides Function PreferredCast(data As Object) As GH_Integer
      ' Only a boxed Integer is wrapped directly; any other input, including Long or Double,
      ' returns Nothing here.
      If TypeOf data Is Integer Then
        Return New GH_Integer(CInt(data))
      End If

      Return Nothing
    End Function

  #End Region

#Region "User Interface"

#Region "Prompt your heart out"

    ''' <summary>
    ''' Prompt the user for a single, whole, integer number.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Integer) As GH_GetterResult
      ' Always reports cancel, so no interactive prompt exists for a single integer; values are
      ' set through the menu text items.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user for a collection of whole, integer numbers.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Integer)) As GH_GetterResult
      ' Plural prompting likewise always reports cancel.
      Return GH_GetterResult.cancel
    End Function
#End Region

#Region "Variant Conversion"
    Protected Overrides Function ConvertT2Var(T As GH_Integer) As GH_Variant
      ' A missing goo becomes an empty variant rather than Nothing.
      If (T Is Nothing) Then Return New GH_Variant()
      Return New GH_Variant(T.Value)
    End Function
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Integer
      If (var Is Nothing) Then Return Nothing
      If (var.Type = GH_VariantType.Int) Then Return New GH_Integer(var._Int)
      ' Double variants are rounded half away from zero, so 2.5 gives 3 and -2.5 gives -3; any
      ' other variant type yields Nothing.
      If (var.Type = GH_VariantType.Double) Then Return New GH_Integer(CInt(Math.Round(var._Double, MidpointRounding.AwayFromZero)))

      Return Nothing
    End Function
#End Region

#Region "Context Menu"
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      ' Without named values the standard menu is used unchanged; the custom layout below applies
      ' only once AddNamedValue has been called.
      If Not Me.HasNamedValues Then
        MyBase.AppendAdditionalMenuItems(menu) : Return
      End If

      Menu_AppendWireDisplay(menu)
      Menu_AppendConnectWires(menu)
      Menu_AppendDisconnectWires(menu)
      Menu_AppendReverseParameter(menu)
      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)
      Menu_AppendSeparator(menu)

      ' Named-value choices appear only when nothing is wired in and the parameter is an input or
      ' floating one, because choosing one overwrites the persistent data.
      If (Me.SourceCount = 0) Then
        If (Me.Kind = GH_ParamKind.input) OrElse (Me.Kind = GH_ParamKind.floating) Then
          ' Starting value for the check-mark comparison; it is replaced only when exactly one
          ' persistent item exists, so with zero or several items no entry is checked unless a
          ' named value equals this number.
          Dim current_value As Integer = -2147483647
          If Me.SourceCount = 0 AndAlso Me.PersistentDataCount = 1 Then
            Dim current_pvalue = Me.PersistentData.FirstItem(True)
            If current_pvalue IsNot Nothing Then
              current_value = current_pvalue.Value
            End If
          End If
          For Each grp As NamedValue In Me.m_namedValues
            ' Each item is checked when its value equals the single persistent value, and it
            ' carries its NamedValue in Tag for Menu_NamedValueClicked.
            Dim item As ToolStripMenuItem = Menu_AppendItem(menu, grp.Name, AddressOf Menu_NamedValueClicked, (Me.SourceCount = 0), (grp.Value = current_value))
            item.Tag = grp
          Next
        End If
      End If
      Menu_AppendSeparator(menu)
      Menu_AppendDestroyPersistent(menu)
      Menu_AppendInternaliseData(menu)
      Menu_AppendExtractParameter(menu)

      Menu_AppendExpression(menu)
    End Sub
    Private Sub Menu_NamedValueClicked(sender As Object, e As EventArgs)
      Dim tsi = TryCast(sender, ToolStripMenuItem)
      ' Ignores events that were not raised by a menu item with a NamedValue tag.
      If (tsi Is Nothing) OrElse (tsi.Tag Is Nothing) OrElse Not (TypeOf tsi.Tag Is NamedValue) Then Return

      Dim named As NamedValue = DirectCast(tsi.Tag, NamedValue)
      ' The undo record is taken before the data is cleared, so it captures the previous
      ' persistent value.
      RecordUndoEvent("Set: " & named.Name)
      ' Replaces all persistent data with exactly one integer, then expires the solution so that
      ' downstream objects recompute.
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Integer(named.Value))
      ExpireSolution(True)
    End Sub

#Region "Value text input"
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim text As String = ""
      ' The text box is prefilled only when there is exactly one persistent value; otherwise it
      ' starts empty.
      If Me.PersistentDataCount = 1 Then
        Dim pValue = Me.PersistentData.FirstItem(False)
        If pValue IsNot Nothing Then text = pValue.ToString()
      End If
      Dim item0 As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Menu_AppendTextItem(item0.DropDown, text, AddressOf MenuSingleIntegerValueKeyDown, AddressOf MenuSingleIntegerValueTextChanged, True, 200, True)
      Return item0
    End Function
    Private Sub MenuSingleIntegerValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Gives colour feedback only: empty text is shown normally and anything the secondary
      ' integer conversion rejects turns red; nothing is committed until Enter.
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim temp = text
        Dim value As Integer = 0
        If GH_Convert.ToInt32(temp, value, GH_Conversion.Secondary) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    Private Sub MenuSingleIntegerValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim txt As String = sender.Text
          ' The typed text is rewritten and written back into the box before parsing, so the
          ' parsed string and the shown string match.
          txt = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(txt)
          sender.Text = txt 'Force the text to update
          e.Handled = True

          ' Data is cleared before parsing, so text that fails conversion leaves the parameter
          ' with no persistent value rather than the old one.
          Me.PersistentData.Clear()
          Dim data As Integer
          If GH_Convert.ToInt32(txt, data, GH_Conversion.Secondary) Then
            Me.PersistentData.Append(New GH_Integer(data))
          End If
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Only Shift alone or Control alone closes the whole menu after committing; with no
          ' modifier, or with both, the menu stays open for further edits.
          If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)
        ' Escape closes the menu without changing any data.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
#End Region

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function
#End Region
#End Region

#Region "Preview"
    Protected Overrides Function VolatileDataDescription() As String
      Dim str As String = MyBase.VolatileDataDescription()
      If Me.HasNamedValues AndAlso Not String.IsNullOrWhiteSpace(str) Then
        ' Splitting on both CR and LF with empty entries removed drops blank lines, so the
        ' rejoined text can have fewer lines than the base description.
        Dim strings() As String = str.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To strings.Length - 1
          Dim n As Integer = 0
          ' Each line that parses as an integer is replaced by the first named value with that
          ' number; for example, with ("Low", 0) registered, a line "0" becomes "Low", while lines
          ' holding other text are left alone.
          If Integer.TryParse(strings(i), n) Then
            For Each nv As NamedValue In Me.m_namedValues
              If nv.Value = n Then
                strings(i) = nv.Name
                Exit For
              End If
            Next
          End If
        Next
        str = String.Join(Environment.NewLine, strings)
      End If
      Return str
    End Function
#End Region

#Region "HTML Help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Integer parameter",
        .Description = "Represents a collection of Integer numeric values. Integer parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
        .ContactURI = "https://forum.example/"
      }
      html.AddRemark("Integer values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Environment.NewLine & "If the result of an expression is not a valid number, the corresponding data entry will be set to zero and a warning will be added to the parameter. The value will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Integer parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) a rounding conversion takes place. When confronted with Strings, a textual evaluation is performed. All floating point input is rounded to the nearest integer value.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
#End Region

#Region "NamedValues"

    ''' <summary>
    ''' Stays Nothing until the first AddNamedValue call and is reset to Nothing by
    ''' ClearNamedValues; the menu, preview and slider code check HasNamedValues before iterating
    ''' it.
    ''' </summary>
    Private m_namedValues As List(Of NamedValue)

    Private Structure NamedValue
      Public Name As String
      Public Value As Integer

      Public Sub New(name As String, value As Integer)
        Me.Name = name
        Me.Value = value
      End Sub
    End Structure

    Public Sub AddNamedValue(name As String, value As Integer)
      If m_namedValues Is Nothing Then m_namedValues = New List(Of NamedValue)

      ' Walks backwards so that RemoveAt does not shift entries still to be checked. Names match
      ' case-insensitively, so adding "red" after "Red" replaces it and moves the entry to the
      ' end. Equal values under different names are all kept.
      For i As Integer = m_namedValues.Count - 1 To 0 Step -1
        If m_namedValues(i).Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
          m_namedValues.RemoveAt(i)
        End If
      Next

      m_namedValues.Add(New NamedValue(name, value))
    End Sub
    Public Sub ClearNamedValues()
      ' Dropping the list rather than clearing it makes HasNamedValues false again.
      m_namedValues = Nothing
    End Sub
    Public ReadOnly Property HasNamedValues As Boolean
      Get
        Return m_namedValues IsNot Nothing AndAlso m_namedValues.Count > 0
      End Get
    End Property
    Friend Sub PopulateValueList(list As GH_ValueList)
      Dim current_value As Integer? = Nothing
      ' A current value is taken only when there is exactly one volatile item, and only if that
      ' item is a GH_Integer.
      If VolatileDataCount = 1 Then
        current_value = VolatileData.AllData(True).OfType(Of GH_Integer)().FirstOrDefault()?.Value
      End If
      For Each grp As NamedValue In Me.m_namedValues
        Dim item As New GH_ValueListItem(grp.Name, grp.Value.ToString("D", CultureInfo.InvariantCulture))
        ' Every entry whose value matches is selected, so two names sharing one value are both
        ' selected.
        If (current_value.HasValue AndAlso current_value.Value = grp.Value) Then
          item.Selected = True
        End If
        list.ListItems.Add(item)
      Next

      ' With no current value the first entry is selected; with a current value that matches no
      ' entry, nothing is selected.
      If (Not current_value.HasValue) AndAlso list.ListItems.Count > 0 Then
        list.ListItems(0).Selected = True
      End If
    End Sub
    Friend Sub PopulateNumberSlider(slider As GH_NumberSlider)
      slider.Slider.Type = GH_SliderAccuracy.Integer
      If HasNamedValues Then
        ' The slider spans the smallest to the largest named value and snaps to each of them; for
        ' example, values 2, 5 and 9 give a 2 to 9 slider that snaps at those three.
        slider.Slider.Minimum = New Decimal(m_namedValues.Min(Function(x) x.Value))
        slider.Slider.Maximum = New Decimal(m_namedValues.Max(Function(x) x.Value))
        slider.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(New Decimal(x.Value))))
        If VolatileDataCount = 1 Then
          ' Applies only when there is exactly one volatile item, and falls back to 0 when that
          ' item is not a GH_Integer.
          slider.SetSliderValue(New Decimal(If(VolatileData.AllData(True).OfType(Of GH_Integer).FirstOrDefault()?.Value, 0)))
        End If
      Else
        ' Without named values the slider gets a fixed 0 to 10 integer range.
        slider.Slider.Minimum = Decimal.Zero
        slider.Slider.Maximum = New Decimal(10L)
      End If
    End Sub
    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)

      ' The slider entry is always offered; the value-list entry is offered only when named values
      ' exist, because PopulateValueList fills the list from them.
      Dim p_op As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}"))
      Dim p_int As ToolStripItem = GH_DocumentObject.Menu_AppendItem(menu, p_op.Desc.Name, New EventHandler(AddressOf Menu_AppendConnectSource), p_op.Icon)
      p_int.Tag = p_op

      If HasNamedValues Then
        Dim vl_op As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}"))
        Dim vl_int As ToolStripItem = GH_DocumentObject.Menu_AppendItem(menu, vl_op.Desc.Name, New EventHandler(AddressOf Menu_AppendConnectSource), vl_op.Icon)
        vl_int.Tag = vl_op
      End If
    End Sub
    Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)
      Dim proxy As IGH_ObjectProxy = TryCast(TryCast(sender, ToolStripMenuItem)?.Tag, IGH_ObjectProxy)
      If (proxy Is Nothing) Then Return

      Dim obj As IGH_DocumentObject = Nothing

      ' The proxy's Guid decides what is built: a value list filled from the named values with an
      ' empty nickname, or a number slider named after this parameter and set up by
      ' PopulateNumberSlider; any other proxy builds nothing.
      If (proxy.Guid = New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}")) Then
        Dim vl As New GH_ValueList() With {.NickName = String.Empty}
        vl.ListItems.Clear()
        PopulateValueList(vl)
        obj = vl
      ElseIf (proxy.Guid = New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")) Then
        Dim ns As New GH_NumberSlider() With {.NickName = Me.Name}
        PopulateNumberSlider(ns)
        obj = ns
      End If

      If (obj IsNot Nothing) Then
        ' The nickname is saved before connecting and restored only when ConnectNewObject
        ' succeeds, after which the new object is expired so that it computes.
        Dim tmp As String = obj.NickName
        If (ConnectNewObject(obj)) Then
          obj.NickName = tmp
          obj.ExpireSolution(True)
        End If
      End If
    End Sub
#End Region

#Region "IGH_PreferredCastSource"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{2E3AB970-8545-46bb-836C-1C11E5610BCE}")
      End Get
    End Property


#End Region
  End Class
End Namespace
