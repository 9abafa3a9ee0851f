' Defines an integer parameter that can carry an allowed range, a validation mode and an ordered
' list of named values. After volatile data is collected, each item is checked against the range
' and then against the named values; depending on Validate it is kept, nulled or clamped, and one
' runtime message per kind of problem is added. Named values also change the context menu, the
' text shown for volatile data, and how a value list or number slider is filled when one is wired
' in or created from the menu. Minimum, Maximum and Validate are written only when they differ
' from their defaults, and Read restores those defaults when a key is missing.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports My.Resources
Imports System.Globalization
Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents the Signed integer Param class, which holds onto signed integers (from -2147483648 to 2147483647).
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Partial Public Class Param_Integer
    Inherits GH_ExpressionParam(Of GH_Integer)
    Implements IGH_InstanceExtendedDescription
    Implements IGH_AutocompleteAwareParam

    #Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_Integer" /> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Integer", "Int", "Contains a collection of integer numbers", "Params", "Primitive")
      ' The full Integer range means no limit: FormatRangeLimit shows the ends as "-Min" and
      ' "+Max", and Write skips them. Validate keeps its default value.
      Minimum = Integer.MinValue
      Maximum = Integer.MaxValue
    End Sub

    #End Region

    Protected Overrides Function InstantiateT() As GH_Integer
      Return New GH_Integer()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Integer
      ' Only a boxed Integer is converted directly; any other input returns Nothing from here.
      If TypeOf data Is Integer Then Return New GH_Integer(DirectCast(data, Integer))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Integer) As GH_GetterResult
      ' Integer data has no interactive picking, so both prompts always cancel.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Integer)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function ConvertT2Var(ByVal T As GH_Integer) As GH_Variant
      ' A null item becomes an empty variant rather than a variant holding zero.
      If T Is Nothing Then
        Return New GH_Variant()
      Else
        Return New GH_Variant(T.Value)
      End If
    End Function

    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Integer
      If var Is Nothing Then Return Nothing
      If var.Type = GH_VariantType.int Then Return New GH_Integer(var._Int)
      ' Doubles round half away from zero, so 2.5 gives 3 and -2.5 gives -3. A double outside the
      ' Integer range makes CInt throw an OverflowException.
      If var.Type = GH_VariantType.double Then Return New GH_Integer(CInt(Math.Round(var._Double, MidpointRounding.AwayFromZero)))
      Return Nothing
    End Function

#Region "Volatile Data"

    ''' <summary>
    ''' Runs after the base class has gathered the data, so it edits the collected tree in place.
    ''' The range check comes first; an item that fails it skips the named-value check because of
    ''' the Continue For.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()

      If Not ((Validate = Validator.None)) Then
        ' Minimum and Maximum are read once, so every item in the pass is tested against the same
        ' bounds.
        Dim bounds = New ValueTuple(Of Integer, Integer)(Minimum, Maximum)

        Dim namedValues As HashSet(Of Integer)
        If HasNamedValues Then
          ' A HashSet turns each membership test into a lookup instead of a scan of the list.
          namedValues = New HashSet(Of Integer)(m_namedValues.Select(Function(x) x.Value))
        Else
          namedValues = Nothing
        End If

        Dim valueInvalid As Boolean = False
        Dim valueOutOfRange As Boolean = False

        For Each branch In m_data.Branches
          For i = 0 To branch.Count - 1
            Dim item = branch(i)
            ' Null entries, including ones nulled earlier in the pass, are not checked again.
            If item Is Nothing Then Continue For

            If item.Value < bounds.Item1 OrElse item.Value > bounds.Item2 Then
              valueOutOfRange = True
              Select Case Validate
                Case Validator.None
                Case Validator.Warning
                Case Validator.Error
                Case Validator.Cull
                  branch(i) = Nothing
                Case Validator.Clamp
                  ' Example: with range [0 .. 10], the value 15 becomes 10 and -4 becomes 0. The
                  ' Warning and Error cases only set the flag, so the item stays unchanged.
                  branch(i) = New GH_Integer(Clamp(item.Value, bounds.Item1, bounds.Item2))
              End Select
              Continue For
            End If

            If HasNamedValues AndAlso Not namedValues.Contains(item.Value) Then
              valueInvalid = True
              ' A value that is not a named value is nulled for Validator values at or above Cull.
              ' There is no clamping for this case.
              If Validate >= Validator.Cull Then
                branch(i) = Nothing
              End If
            End If
          Next
        Next

        ' Only one message per kind is added, however many items failed. Cull raises an Error even
        ' though the failing items are already removed.
        Dim warningLevel As GH_RuntimeMessageLevel = GH_RuntimeMessageLevel.Remark
        Select Case Validate
          Case Validator.Warning
            warningLevel = GH_RuntimeMessageLevel.Warning
          Case Validator.Error
            warningLevel = GH_RuntimeMessageLevel.Error
          Case Validator.Cull
            warningLevel = GH_RuntimeMessageLevel.Error
          Case Validator.Clamp
            warningLevel = GH_RuntimeMessageLevel.Warning
        End Select

        If valueInvalid Then
          Me.AddRuntimeMessage(warningLevel, String.Format("{0} value is invalid.", Me.Name))
        End If

        If valueOutOfRange Then
          Me.AddRuntimeMessage(warningLevel, String.Format("{0} is out of range. Valid range is [{1} .. {2}]", Me.Name, Me.FormatRangeLimit(Minimum), Me.FormatRangeLimit(Maximum)))
        End If
      End If
    End Sub

    ''' <summary>
    ''' Example: Clamp(15, 0, 10) returns 10, Clamp(-4, 0, 10) returns 0 and Clamp(5, 0, 10) returns
    ''' 5. The code assumes lower is not greater than upper.
    ''' </summary>
    Private Shared Function Clamp(ByVal value As Integer, ByVal lower As Integer, ByVal upper As Integer) As Integer
      If value < lower Then
        Return lower
      End If
      If value > upper Then
        Return upper
      End If
      Return value
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' The three properties are set from outside this class or by Read, and are stored by Write.
    ''' </summary>
    Friend Property Validate As Validator

    Friend Property Minimum As Integer

    Friend Property Maximum As Integer

#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return Res_ObjectIcons.Param_Integer_24x24
      End Get
    End Property

    ''' <summary>
    ''' Adds no picture to the extended description.
    ''' </summary>
    Private ReadOnly Property Diagram As Bitmap Implements IGH_InstanceExtendedDescription.Diagram
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property ExtendedDescription As String Implements IGH_InstanceExtendedDescription.ExtendedDescription
      Get
        Dim rangeDescription As String = String.Empty
        Dim namedValueDescription As String = String.Empty

        ' A range line appears only when at least one limit has been set. Example: Minimum 0 with
        ' Maximum left unset gives "Range: [0 .. +Max]".
        If Minimum <> Integer.MinValue OrElse Maximum <> Integer.MaxValue Then
          rangeDescription = String.Format("Range: [{0} .. {1}]", FormatRangeLimit(Minimum), FormatRangeLimit(Maximum))
        End If

        If HasNamedValues Then
          Dim builder = New System.Text.StringBuilder()
          ' Two line breaks separate the range line from the list of named values.
          If Not String.IsNullOrEmpty(rangeDescription) Then
            builder.AppendLine()
            builder.AppendLine()
          End If

          For Each item In m_namedValues
            ' A null Description maps to -1, so entries added through the public AddNamedValue,
            ' which stores Nothing, are left out of this text. An empty description prints "value)
            ' name", and a non-empty one appends " - description".
            Select Case If(item.Description?.Length, -1)
              Case -1
                ' Do nothing
              Case 0
                builder.AppendLine(String.Format("{0}) {1}", item.Value, item.Name))
              Case Else
                builder.AppendLine(String.Format("{0}) {1} - {2}", item.Value, item.Name, item.Description))
            End Select
          Next

          namedValueDescription = builder.ToString()
        End If

        Return rangeDescription & namedValueDescription
      End Get
    End Property

    ''' <summary>
    ''' The two extreme values are shown as symbolic ends rather than their ten-digit numbers.
    ''' </summary>
    Private Function FormatRangeLimit(ByVal value As Integer) As String
      Select Case value
        Case Integer.MinValue
          Return "-Min"
        Case Integer.MaxValue
          Return "+Max"
        Case Else
          Return GH_Format.FormatInteger(value)
      End Select
    End Function

#Region "Sources & Sinks"
    ''' <summary>
    ''' Without named values the base menu is used unchanged. With them, this method builds its own
    ''' menu, adding a pick list of named values between the data-shaping items and the
    ''' persistent-data items.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      If Not HasNamedValues Then
        MyBase.AppendAdditionalMenuItems(menu)
        Return
      End If
      Menu_AppendWireDisplay(menu)
      Menu_AppendConnectWires(menu)
      Menu_AppendDisconnectWires(menu)
      Menu_AppendReverseParameter(menu)
      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)
      Menu_AppendSeparator(menu)
      If SourceCount = 0 Then
        If Kind = GH_ParamKind.input OrElse Kind = GH_ParamKind.floating Then
          ' The unset marker stays in place unless exactly one persistent value exists.
          Dim input As Integer = Rhino.RhinoMath.UnsetIntIndex

          Dim item As GH_Integer
          If SourceCount = 0 AndAlso PersistentDataCount = 1 Then
            item = Me.PersistentData.FirstItem(True)
            If item IsNot Nothing Then
              input = item.Value
            End If
          End If

          For Each namedValue In m_namedValues
            ' Each item is enabled only while nothing is wired in. An item is checked when its
            ' value equals the single persistent value. The Tag carries the NamedValue to the
            ' click handler.
            Dim menuItem = Menu_AppendItem(menu, namedValue.Name, AddressOf Menu_NamedValueClicked, SourceCount = 0, namedValue.Value = input)
            menuItem.Tag = namedValue
            menuItem.ToolTipText = namedValue.Description
          Next
        End If
      End If

      Menu_AppendSeparator(menu)
      Menu_AppendDestroyPersistent(menu)
      Menu_AppendInternaliseData(menu)
      Menu_AppendExtractParameter(menu)

      Menu_AppendExpression(menu)
    End Sub

    ''' <summary>
    ''' The undo record is taken before the persistent data is replaced, so undo can restore the
    ''' earlier data. The new data is a single value, and expiring the solution recomputes
    ''' downstream objects.
    ''' </summary>
    Private Sub Menu_NamedValueClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim menuItem = TryCast(sender, ToolStripMenuItem)
      If menuItem IsNot Nothing AndAlso menuItem.Tag IsNot Nothing AndAlso TypeOf menuItem.Tag Is NamedValue Then
        Dim namedValue As NamedValue = DirectCast(menuItem.Tag, NamedValue)
        Me.RecordUndoEvent("Set: " & namedValue.Name)
        Me.PersistentData.Clear()
        Me.PersistentData.Append(New GH_Integer(namedValue.Value))
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' The text box is pre-filled only when exactly one persistent value exists; otherwise it
    ''' starts empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      Dim item_string As String = ""
      If PersistentDataCount = 1 Then
        Dim item As GH_Integer = PersistentData.FirstItem(False)
        If item IsNot Nothing Then
          item_string = item.ToString
        End If
      End If
      Dim result As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      Menu_AppendTextItem(result.DropDown, item_string, AddressOf MenuSingleIntegerValueKeyDown, AddressOf MenuSingleIntegerValueTextChanged, True, 200, True)

      Return result
    End Function
    ''' <summary>
    ''' Only colours the text box: it turns red when the text cannot be converted to an integer, and
    ''' empty text counts as neutral. Nothing is stored here.
    ''' </summary>
    Private Sub MenuSingleIntegerValueTextChanged(sender As GH_MenuTextBox, text As String)
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim tmp As Integer = 0
        If GH_Convert.ToInt32(text, tmp, GH_Conversion.Secondary) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    Private Sub MenuSingleIntegerValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim val As String = sender.Text
          ' The text is rewritten to its display syntax and written back to the box before it is
          ' parsed.
          val = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(val)
          sender.Text = val
          e.Handled = True
          ' Persistent data is cleared before parsing. Unparseable text therefore leaves the
          ' parameter with no persistent data rather than its old value.
          PersistentData.Clear()
          Dim num As Integer = 0
          If GH_Convert.ToInt32(val, num, GH_Conversion.Secondary) Then
            PersistentData.Append(New GH_Integer(num))
          End If
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' A plain Enter keeps the menu open; Enter with Shift or Control held closes the whole
          ' menu.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Replaces each line of the base description that parses entirely as an integer with the name
    ''' of the first named value equal to it. Example: with named value 3 "Auto", a line "3" becomes
    ''' "Auto".
    ''' </summary>
    Protected Overrides Function VolatileDataDescription() As String
      Dim volatileDescription = MyBase.VolatileDataDescription()

      If HasNamedValues AndAlso Not String.IsNullOrWhiteSpace(volatileDescription) Then
        ' The text is split on the carriage-return and line-feed characters one by one, with empty
        ' entries removed. Blank lines are therefore lost when the lines are joined again.
        Dim lines As String() = volatileDescription.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To lines.Length - 1
          Dim value As Integer = 0
          If Integer.TryParse(lines(i), value) Then
            For Each namedValue In m_namedValues
              If namedValue.Value = value Then
                lines(i) = namedValue.Name
                Exit For
              End If
            Next
          End If
        Next

        volatileDescription = String.Join(Environment.NewLine, lines)
      End If

      Return volatileDescription
    End Function
#End Region

#Region "Menu append"

    ''' <summary>
    ''' Builds the help page from a title, a description and three remarks. These cover how
    ''' expressions are applied, how input is converted, and the errors raised for data that cannot
    ''' be cast.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Integer parameter",
        .Description = "Represents a collection of Integer numeric values. Integer parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
        .ContactURI = "https://forum.example/"
      }

      html.AddRemark(String.Concat(
        "Integer values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> ",
        Environment.NewLine,
        "If the result of an expression is not a valid number, the corresponding data entry will be set to zero and a warning will be added to the parameter. The value will not be removed from the data set in order to avoid list mismaching down the line."),
        GH_HtmlFormatterPalette.Black,
        GH_HtmlFormatterPalette.White)

      html.AddRemark("Integer parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) a rounding conversion takes place. When confronted with Strings, a textual evaluation is performed. All floating point input is rounded to the nearest integer value.",
        GH_HtmlFormatterPalette.Black,
        GH_HtmlFormatterPalette.White)

      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
        GH_HtmlFormatterPalette.Black,
        GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
#End Region

#Region "Named values"
    ''' <summary>
    ''' Private record for one named value. Description stays Nothing when the value is added
    ''' through the public overload, and becomes an empty string at least when added through the
    ''' Friend overload.
    ''' </summary>
    Private Structure NamedValue

      Public Sub New(value As Integer, name As String, Optional description As String = Nothing)
        Me.Value = value
        Me.Name = name
        Me.Description = description
      End Sub

      Public Value As Integer
      Public Name As String
      Public Description As String
    End Structure

    ''' <summary>
    ''' Stays Nothing until the first AddNamedValue call. The order in which values are added is the
    ''' order shown in menus, value lists and descriptions.
    ''' </summary>
    Private m_namedValues As List(Of NamedValue)

    ''' <summary>
    ''' Add a named value to this parameter.
    ''' </summary>
    ''' <param name="name">Name of value.</param>
    ''' <param name="value">Value as integer.</param>
    Public Sub AddNamedValue(name As String, value As Integer)
      If m_namedValues Is Nothing Then
        m_namedValues = New List(Of NamedValue)()
      End If

      ' Names are unique regardless of case, but values may repeat. Example: adding "Auto"=0 and
      ' then "auto"=1 leaves only "auto"=1, placed at the end of the list. The loop runs backwards
      ' so that RemoveAt does not shift entries it has not yet visited.
      For i = m_namedValues.Count - 1 To 0 Step -1
        If m_namedValues(i).Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
          m_namedValues.RemoveAt(i)
        End If
      Next

      m_namedValues.Add(New NamedValue(value, name, Nothing))
    End Sub

    ''' <summary>
    ''' Add a named value to this parameter.
    ''' </summary>
    ''' <param name="value">Value as integer.</param>
    ''' <param name="name">Name of value.</param>
    ''' <param name="description">Optional description for the named value.</param>
    Friend Sub AddNamedValue(value As Integer, name As String, Optional description As String = Nothing)
      If m_namedValues Is Nothing Then
        m_namedValues = New List(Of NamedValue)()
      End If

      ' Same replace-by-name rule as the public overload. A missing description is stored as an
      ' empty string, so the entry still appears in ExtendedDescription.
      For i = m_namedValues.Count - 1 To 0 Step -1
        If m_namedValues(i).Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
          m_namedValues.RemoveAt(i)
        End If
      Next

      m_namedValues.Add(New NamedValue(value, name, If(description, String.Empty)))
    End Sub

    ''' <summary>
    ''' Removes all named values and descriptions.
    ''' </summary>
    Public Sub ClearNamedValues()
      ' Setting the list to Nothing makes HasNamedValues false; the next AddNamedValue creates a
      ' new list.
      m_namedValues = Nothing
    End Sub

    ''' <summary>
    ''' Indicates whether or not this integer parameter has named values.
    ''' </summary>
    Public ReadOnly Property HasNamedValues As Boolean
      Get
        ' An empty list counts the same as no list.
        Return m_namedValues IsNot Nothing AndAlso m_namedValues.Count > 0
      End Get
    End Property

    ''' <summary>
    ''' Indicates that a source is being connected to the parameter.
    ''' This hook can be used to customize an autocompletion list.
    ''' </summary>
    ''' <param name="source">The source parameter that has been connected.</param>
    Private Sub SourceWireConnected(source As IGH_Param) Implements IGH_AutocompleteAwareParam.SourceWireConnected
      ' Only value lists (when there are named values) and number sliders are populated. Other
      ' sources are left untouched.
      If HasNamedValues AndAlso TypeOf source Is GH_ValueList Then
        ' A value list gets the named values only if this parameter has some. A number slider is
        ' adjusted in either case.
        PopulateValueList(DirectCast(source, GH_ValueList))
      End If

      If TypeOf source Is GH_NumberSlider Then PopulateNumberSlider(DirectCast(source, GH_NumberSlider))

    End Sub

    ''' <summary>
    ''' Replaces the items of a value list with the named values.
    ''' </summary>
    ''' <param name="list"></param>
    Private Sub PopulateValueList(list As GH_ValueList)
      ' Any existing list items are discarded and replaced by the named values.
      list.ListItems.Clear()

      ' Find current value.
      Dim currentValue As Integer? = Nothing

      ' A current value is used only when there is exactly one volatile item and it is a
      ' GH_Integer; otherwise currentValue stays Nothing.
      If VolatileDataCount = 1 Then
        currentValue = VolatileData.AllData(True).OfType(Of GH_Integer)().FirstOrDefault()?.Value
      Else
        currentValue = Nothing
      End If

      For Each namedValue In m_namedValues
        ' Each value is written with the invariant "D" format, so -3 becomes "-3" whatever the
        ' culture.
        Dim listItem = New GH_ValueListItem(namedValue.Name, namedValue.Value.ToString("D", CultureInfo.InvariantCulture))
        If currentValue.HasValue AndAlso currentValue.Value = namedValue.Value Then
          listItem.Selected = True
        End If
        list.ListItems.Add(listItem)
      Next

      ' With no current value the first item is selected. If a current value exists but matches no
      ' named value, no item is selected.
      If Not currentValue.HasValue Then
        If list.ListItems.Count > 0 Then
          list.ListItems(0).Selected = True
        End If
      End If

    End Sub

    ''' <summary>
    ''' Adjusts the ranges and snapping of a number slider.
    ''' </summary>
    ''' <param name="slider"></param>
    Private Sub PopulateNumberSlider(slider As GH_NumberSlider)
      ' The steps run in order and later ones win. First the limits are set, with unset ends
      ' becoming 0 and 10. Then the value is set to Minimum if one was given. Next, named values
      ' replace any unset limit and add snap points. Last, a single current volatile value sets
      ' the slider.
      slider.Slider.Type = GH_SliderAccuracy.Integer
      slider.Slider.Minimum = Convert.ToDecimal(If(Minimum = Integer.MinValue, 0, Minimum))
      slider.Slider.Maximum = Convert.ToDecimal(If(Maximum = Integer.MaxValue, 10, Maximum))

      If Minimum <> Integer.MinValue Then
        slider.SetSliderValue(Convert.ToDecimal(Minimum))
      End If

      If HasNamedValues Then
        ' Example: with no limits set and named values 2, 5 and 9, the slider runs from 2 to 9 and
        ' snaps to each of the three.
        If Minimum = Integer.MinValue Then slider.Slider.Minimum = m_namedValues.Select(Function(x) x.Value).Min()
        If Maximum = Integer.MaxValue Then slider.Slider.Maximum = m_namedValues.Select(Function(x) x.Value).Max()
        slider.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(CDec(x.Value))))
      End If

      If VolatileDataCount = 1 Then
        Dim val = VolatileData.AllData(True).OfType(Of GH_Integer)().FirstOrDefault()?.Value
        If val IsNot Nothing Then
          slider.SetSliderValue(Convert.ToDecimal(val))
        End If
      End If
    End Sub

    ''' <summary>
    ''' Attaches menu items to the parameter context menu.
    ''' </summary>
    ''' <param name="menu">Menu to attach to.</param>
    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      ' The slider entry is always offered, and the value-list entry only when named values exist.
      ' Each menu item's Tag holds the proxy that Menu_AppendConnectSource reads back.
      MyBase.Menu_AppendConnectSources(menu)

      Dim sliderProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}"))
      Dim item1 = Menu_AppendItem(menu, sliderProxy.Desc.Name, AddressOf Menu_AppendConnectSource, sliderProxy.Icon)
      item1.Tag = sliderProxy

      If HasNamedValues Then
        Dim listProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}"))
        Dim item2 = Menu_AppendItem(menu, listProxy.Desc.Name, AddressOf Menu_AppendConnectSource, listProxy.Icon)
        item2.Tag = listProxy
      End If

    End Sub

    ''' <summary>
    ''' Appends a source of the present object type to the parameter.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)
      Dim tool_proxy = TryCast(TryCast(sender, ToolStripMenuItem)?.Tag, IGH_ObjectProxy)
      If tool_proxy IsNot Nothing Then
        Dim source_object As IGH_DocumentObject = Nothing

        ' The two GUIDs match the ones added in Menu_AppendConnectSources. A proxy with any other
        ' GUID creates nothing.
        If tool_proxy.Guid = New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}") Then
          Dim source = New GH_ValueList() With {.NickName = String.Empty}
          PopulateValueList(source)
          source_object = source
        ElseIf tool_proxy.Guid = New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}") Then
          Dim source = New GH_NumberSlider() With {.NickName = Name}
          PopulateNumberSlider(source)
          source_object = source
        End If

        If source_object IsNot Nothing Then
          ' The nickname is captured before connecting and written back after a successful
          ' connect. The value list therefore keeps an empty nickname, and the slider keeps this
          ' parameter's name.
          Dim nickname = source_object.NickName
          If ConnectNewObject(source_object) Then
            source_object.NickName = nickname
            source_object.ExpireSolution(True)
          End If
        End If
      End If
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2E3AB970-8545-46bb-836C-1C11E5610BCE}")
      End Get
    End Property

#Region "IO"

    ''' <summary>
    ''' Keys are written only for non-default values. The fallbacks in Read then rebuild the
    ''' defaults for files that lack them.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Me.Minimum <> Integer.MinValue Then
        writer.SetInt32("Minimum", Me.Minimum)
      End If

      If Me.Maximum <> Integer.MaxValue Then
        writer.SetInt32("Maximum", Me.Maximum)
      End If

      If Not Me.Validate = Validator.None Then
        writer.SetInt32("Validate", CInt(Me.Validate))
      End If

      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' TryGetInt32 writes into the property through a ByRef argument. When a key is missing, the
      ' default is set again explicitly.
      If Not reader.TryGetInt32("Minimum", Me.Minimum) Then
        Me.Minimum = Integer.MinValue
      End If

      If Not reader.TryGetInt32("Maximum", Me.Maximum) Then
        Me.Maximum = Integer.MaxValue
      End If

      Dim validateValue As Integer = 0
      reader.TryGetInt32("Validate", validateValue)
      ' A missing key leaves validateValue at 0. Any integer that is not a defined Validator
      ' member falls back to Validator.None.
      Me.Validate = If([System].Enum.IsDefined(GetType(Validator), validateValue), CType(validateValue, Validator), Validator.None)

      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
