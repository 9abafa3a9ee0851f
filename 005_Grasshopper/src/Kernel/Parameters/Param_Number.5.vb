' Defines the floating-point number parameter: it casts doubles and 32-bit integers into GH_Number
' items, converts to and from GH_Variant for expressions, and adds angle support that can switch
' stored values between radians and degrees. An optional list of named values changes the context
' menu into a list of pick-able presets and lets the parameter build a pre-configured number
' slider or value list as a new source. AngleParameter and UseDegrees together decide how named
' values are labelled, which state tag is shown, how new sliders are ranged and what is saved by
' Write and restored by Read.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Globalization

Imports Rhino
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Undo.Actions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' The identifier here is the same one Menu_AppendConnectSources and Menu_AppendConnectSource use
  ''' to emit and recognise the number slider proxy.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_Number"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
    End Sub

#End Region

#Region "Casting"
    ''' <summary>
    ''' Creates a new variable of the given type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number()
    End Function

    ''' <summary>
    ''' Attempts to convert a single item to the required type.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      ' Only Double and Int32 are converted here; every other type gets Nothing from this method.
      If TypeOf data Is Double Then
        Return New GH_Number(DirectCast(data, Double))
      End If
      If TypeOf data Is Int32 Then
        Return New GH_Number(CDbl(DirectCast(data, Int32)))
      End If

      Return Nothing
    End Function

#End Region

#Region "Prompting"
    ''' <summary>
    ''' Prompt the user for a single value.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      ' No interactive prompt exists for numbers; single and plural prompts both report cancel, so
      ' values come from the menu text boxes instead.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user for a set of values.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

    Protected Overrides Function ConvertT2Var(ByVal T As GH_Number) As GH_Variant
      ' A null item becomes an empty variant rather than a zero value.
      Return If(T Is Nothing, New GH_Variant(), New GH_Variant(T.Value))
    End Function
    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Number
      ' Only int and double variants map back to numbers; any other variant type yields Nothing.
      Select Case var.Type
        Case GH_VariantType.int
          Return New GH_Number(CDbl(var._Int))
        Case GH_VariantType.[double]
          Return New GH_Number(var._Double)
      End Select

      Return Nothing
    End Function

#Region "Number Properties"

    Public Property AngleParameter As Boolean
      Get
        Return m_angleParameter
      End Get
      Set(value As Boolean)
        m_angleParameter = value
      End Set
    End Property
    Private m_angleParameter As Boolean = False

    Public Property UseDegrees As Boolean
      Get
        Return m_useDegrees
      End Get
      Set(value As Boolean)
        ' Only a real change rewrites Description, so setting the same value twice cannot swap the
        ' words back and forth. For example "Angle in radians" becomes "Angle in degrees" on true
        ' and returns on false.
        If value <> m_useDegrees Then
          m_useDegrees = value

          If value Then
            Description = Description.Replace("radians", "degrees")
            Description = Description.Replace("Radians", "Degrees")
          Else
            Description = Description.Replace("degrees", "radians")
            Description = Description.Replace("Degrees", "Radians")
          End If
        End If
      End Set
    End Property
    Private m_useDegrees As Boolean = False

#End Region

#Region "UI Methods"
    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags = MyBase.StateTags
        ' The degrees tag is shown only when both flags are set; UseDegrees alone on a non-angle
        ' parameter adds nothing.
        If AngleParameter AndAlso UseDegrees Then
          tags.Add(New GH_StateTag_Degrees())
        End If
        Return tags
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property

    ''' <summary>
    ''' Generates all the menu items.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      ' Without named values the standard base menu is used; with them the menu is assembled by
      ' hand so the preset items can sit between the data-handling entries and the prompts.
      If Not HasNamedValues Then
        MyBase.AppendAdditionalMenuItems(menu)
      Else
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
            ' NaN never equals any number, so no preset is checked unless exactly one persistent
            ' value exists.
            Dim maybeCurr As Double = Double.NaN 'current state

            If SourceCount = 0 AndAlso PersistentDataCount = 1 Then
              Dim number As GH_Number = PersistentData.FirstItem(True)
              If number IsNot Nothing Then
                maybeCurr = number.Value
              End If
            End If

            For Each namedValue As NamedValue In m_namedValues
              ' Each entry's label and check state come from the same pair: the key is the menu
              ' text and Item2 is the numeric value compared against the current one and later
              ' written by Menu_NamedValueClicked.
              Dim keyValue = namedValue.ToKeyValuePair(AngleParameter, UseDegrees)
              Dim item = Menu_AppendItem(menu, keyValue.Key, AddressOf Menu_NamedValueClicked,
                                SourceCount = 0, keyValue.Value.Item2 = maybeCurr)
              item.Tag = keyValue
            Next
          End If
        End If
        Dim item1 = Menu_CustomSingleValueItem()
        If item1 Is Nothing Then
          Menu_AppendPromptOne(menu)
        Else
          ' Custom set items are disabled whenever a wire feeds the parameter, since persistent
          ' data would be ignored then.
          item1.Enabled = item1.Enabled And SourceCount = 0
          menu.Items.Add(item1)
        End If
        Dim item2 = Menu_CustomMultiValueItem()
        If item2 Is Nothing Then
          Menu_AppendPromptMore(menu)
        Else
          item2.Enabled = item2.Enabled And SourceCount = 0
          menu.Items.Add(item2)
        End If
        Menu_AppendSeparator(menu)
        Menu_AppendDestroyPersistent(menu)
        Menu_AppendInternaliseData(menu)
        Menu_AppendExtractParameter(menu)
        Menu_AppendExpression(menu)
      End If

      If AngleParameter Then
        Dim mi = Menu_AppendItem(menu, "Degrees", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, UseDegrees)
        Menu_MoveItem(mi, "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub

    Private Sub Menu_NamedValueClicked(sender As Object, e As EventArgs)

      Dim item As ToolStripMenuItem = Nothing

      item = TryCast(sender, ToolStripMenuItem)

      If item IsNot Nothing AndAlso item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is KeyValuePair(Of String, (String, Double)) Then
        Dim new_val = DirectCast(item.Tag, KeyValuePair(Of String, (String, Double)))

        ' The undo event is recorded before the data changes so undo restores the previous
        ' persistent value.
        RecordUndoEvent("Set: " & new_val.Key)
        ' Picking a preset replaces all persistent data with the single value from the tag's
        ' Item2.
        PersistentData.Clear()
        PersistentData.Append(New GH_Number(new_val.Value.Item2))
        ExpireSolution(True)
      End If
    End Sub

    Private Sub Menu_DegreesClicked(sender As Object, e As EventArgs)

      ' The undo label names the unit being switched to, checked before the flag flips.
      If UseDegrees Then
        RecordUndoEvent("Use Radians")
      Else
        RecordUndoEvent("Use Degrees")
      End If

      UseDegrees = Not UseDegrees

      ' Stored numbers are converted in place after the flag flips, so a persistent 3.14159
      ' becomes about 180 when switching to degrees and back to radians on the next click.
      For Each num As GH_Number In PersistentData
        If num IsNot Nothing Then
          If UseDegrees Then
            num.Value = RhinoMath.ToDegrees(num.Value)
          Else
            num.Value = RhinoMath.ToRadians(num.Value)
          End If
        End If
      Next

      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As New ToolStripMenuItem()
      Dim str As String = ""

      item.Text = "Set " & TypeName

      ' The text box is pre-filled only when exactly one persistent value exists; otherwise it
      ' starts empty.
      If PersistentDataCount = 1 Then
        Dim pd As GH_Number = PersistentData.FirstItem(False)
        If pd IsNot Nothing Then str = pd.ToString()
      End If

      Menu_AppendTextItem(item.DropDown, str, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SingleDoubleValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_SingleDoubleValueTextChanged), True, 200, True)
      Return item
    End Function

    Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      ' An empty box is treated as neutral rather than invalid, so it is not coloured red.
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      Dim value As Double = 0
      Dim foo = text
      ' Text that GH_Convert cannot read as a double turns the box red; nothing is stored while
      ' typing, only on Enter.
      If GH_Convert.ToDouble(foo, value, GH_Conversion.Secondary) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub

    Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)

      If e.KeyCode = Keys.Enter Then
        Dim expr As String = sender.Text
        ' The expression is rewritten for display and written back into the box before parsing.
        expr = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(expr)
        sender.Text = expr

        e.Handled = True
        ' Data is cleared before parsing, so text that fails to convert leaves the parameter with
        ' no persistent value at all.
        PersistentData.Clear()

        Dim val As Double
        If GH_Convert.ToDouble(expr, val, GH_Conversion.Secondary) Then
          PersistentData.Append(New GH_Number(val))
        End If

        OnObjectChanged(GH_ObjectEventType.PersistentData)

        ' Holding Shift or Control while pressing Enter also closes the whole menu; a plain Enter
        ' keeps it open.
        If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
          sender.CloseEntireMenuStructure()
        End If
        ExpireSolution(True)
      ElseIf e.KeyCode = Keys.Escape Then
        sender.CloseEntireMenuStructure()
      End If
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Double parameter",
        .Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
        .ContactURI = "https://forum.example/"}
      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Environment.NewLine & "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Immutable preset pairing a display name with a number. For angle parameters Value is read as
    ''' a multiple of pi, so 0.5 means a quarter turn.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(itemName As String, itemValue As Double)
        Me.Name = itemName
        Me.Value = itemValue
      End Sub

      Public Function ToKeyValuePair(angle As Boolean, degrees As Boolean) As KeyValuePair(Of String, (String, Double))
        ' The default pair keeps the name as key and the round-trip invariant text plus the raw
        ' number as value; every branch below replaces it.
        Dim rc As KeyValuePair(Of String, (String, Double)) = New KeyValuePair(Of String, (String, Double))(Name, (Value.ToString("R", CultureInfo.InvariantCulture), Value))
        If angle Then
          Dim tolerance = Double.NaN
          Dim ratio = GH_Convert.ToRatio(Value, tolerance, 3600UL)
          ' Degree mode scales by 180: Value 0.5 gives key "90°", and if ToRatio yields 1 and 2,
          ' expression "1 / 2 * 180" and number 90. Radian mode gives key "1/2 * Pi ㎭", expression
          ' "1 / 2 * Pi" and number about 1.5708.
          If degrees Then
            rc = New KeyValuePair(Of String, (String, Double))(
                    $"{Math.Round(Value * 180, 10)}°",
                    ($"{ratio.Item1} / {ratio.Item2} * 180", Value * 180))
          Else
            rc = New KeyValuePair(Of String, (String, Double))(
                    $"{ratio.Item1}/{ratio.Item2} * Pi ㎭",
                    ($"{ratio.Item1} / {ratio.Item2} * Pi", Value * Math.PI))
          End If
        Else
          ' Non-angle keys use current-culture formatting for the label, while Item1 keeps
          ' invariant round-trip text so the value parses identically anywhere.
          rc = New KeyValuePair(Of String, (String, Double))($"{Value}", (Value.ToString("R", CultureInfo.InvariantCulture), Value))
        End If

        ' A named preset wraps the label, so name "Half" in degree mode shows as "Half (90°)"; an
        ' empty name shows the bare label.
        If String.IsNullOrEmpty(Name) Then
          Return rc
        Else
          Return New KeyValuePair(Of String, (String, Double))($"{Name} ({rc.Key})", rc.Value)
        End If
      End Function

      Public ReadOnly Name As String
      Public ReadOnly Value As Double
    End Structure
    Private m_namedValues As List(Of NamedValue)
    ''' <summary>
    ''' Adding replaces rather than duplicates. An empty or null name removes earlier entries with
    ''' the same value; a real name removes earlier entries whose name matches ignoring case. Adding
    ''' ("a", 1) then ("A", 2) leaves only ("A", 2). The new entry always goes at the end.
    ''' </summary>
    Public Sub AddNamedValue(name As String, value As Double)
      If m_namedValues Is Nothing Then
        m_namedValues = New List(Of NamedValue)
      End If
      If String.IsNullOrEmpty(name) Then
        ' The loops walk backwards so RemoveAt does not shift entries that have not been checked
        ' yet.
        For i = m_namedValues.Count - 1 To 0 Step -1
          If value.Equals(m_namedValues(i).Value) Then
            m_namedValues.RemoveAt(i)
          End If
        Next
      Else
        For i = m_namedValues.Count - 1 To 0 Step -1
          If name.Equals(m_namedValues(i).Name, StringComparison.OrdinalIgnoreCase) Then
            m_namedValues.RemoveAt(i)
          End If
        Next
      End If
      m_namedValues.Add(New NamedValue(name, value))
    End Sub
    Public Sub ClearNamedValues()
      ' Clearing drops the list entirely; AddNamedValue recreates it on demand and HasNamedValues
      ' treats Nothing as empty.
      m_namedValues = Nothing
    End Sub
    Public ReadOnly Property HasNamedValues As Boolean
      Get
        Return m_namedValues IsNot Nothing AndAlso m_namedValues.Count > 0
      End Get
    End Property
    ''' <summary>
    ''' Must only be called when named values exist, because the loop enumerates m_namedValues
    ''' without a null check.
    ''' </summary>
    Friend Sub PopulateValueList(list As GH_ValueList)
      Dim currentValue As Double?
      ' A current value is taken only when exactly one volatile item exists; any other count
      ' leaves it unset.
      If VolatileDataCount <> 1 Then
        currentValue = Nothing
      Else
        currentValue = VolatileData.AllData(True).OfType(Of GH_Number)().FirstOrDefault()?.Value
      End If
      For Each namedValue In m_namedValues
        Dim item = namedValue.ToKeyValuePair(AngleParameter, UseDegrees)
        ' List items carry the expression text, not the number, so the value list evaluates the
        ' same ratio expression shown in the tooltip data.
        Dim li = New GH_ValueListItem(item.Key, item.Value.Item1)
        If currentValue.HasValue AndAlso currentValue.Value = item.Value.Item2 Then
          li.Selected = True
        End If
        list.ListItems.Add(li)
      Next
      ' With no current value the first item is selected; with a current value that matches no
      ' preset, nothing is selected.
      If Not currentValue.HasValue AndAlso list.ListItems.Count > 0 Then
        list.ListItems(0).Selected = True
      End If
    End Sub

    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)

      ' The slider entry is always offered; the value-list entry appears only when presets exist
      ' to fill it.
      Dim proxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}"))
      Dim slider = Menu_AppendItem(menu, proxy.Desc.Name, AddressOf Menu_AppendConnectSource, proxy.Icon)
      slider.Tag = proxy
      If HasNamedValues Then
        Dim valueList = Instances.ComponentServer.EmitObjectProxy(New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}"))
        Dim dropdown = Menu_AppendItem(menu, valueList.Desc.Name, AddressOf Menu_AppendConnectSource, valueList.Icon)
        dropdown.Tag = valueList
      End If
    End Sub

    Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)
      ' The proxy stored in the menu item's Tag decides which source object is built below.
      Dim proxy = TryCast(TryCast(sender, ToolStripMenuItem)?.Tag, IGH_ObjectProxy)
      If proxy Is Nothing Then Return
      Dim source As IGH_DocumentObject = Nothing

      If proxy.Guid = New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}") Then
        Dim valueList As New GH_ValueList With {.NickName = String.Empty}
        valueList.ListItems.Clear()
        PopulateValueList(valueList)
        source = valueList
      ElseIf proxy.Guid = New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}") Then
        ' Slider defaults: degrees give an integer 0 to 360 range, radians a six-decimal 0 to 2π
        ' range, and non-angle parameters 0 to 1 starting at 0.5.
        Dim slider As New GH_NumberSlider With {.NickName = Name}
        slider.Slider.Type = GH_SliderAccuracy.Float
        If AngleParameter Then
          If UseDegrees Then
            slider.Slider.Type = GH_SliderAccuracy.Integer
            slider.Slider.Minimum = 0
            slider.Slider.Maximum = 360
            slider.SetSliderValue(0)
          Else
            slider.Slider.DecimalPlaces = 6
            slider.Slider.Minimum = 0
            slider.Slider.Maximum = CDec(2 * Math.PI)
            slider.SetSliderValue(0)
          End If
        End If

        ' Presets override those ranges: the slider spans the smallest to largest preset, snaps to
        ' each one and starts at the minimum. Values {2, 5, 9} give range 2 to 9 with three snap
        ' points.
        If HasNamedValues Then
          slider.Slider.Minimum = CDec(m_namedValues.Select(Function(x) x.Value).Min())
          slider.Slider.Maximum = CDec(m_namedValues.Select(Function(x) x.Value).Max())
          slider.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(CDec(x.Value))))
          slider.SetSliderValue(slider.Slider.Minimum)
        ElseIf Not AngleParameter Then
          slider.Slider.Minimum = 0.0D
          slider.Slider.Maximum = 1
          slider.SetSliderValue(0.5D)
        End If
        Dim value As Double? = VolatileData.AllData(True).OfType(Of GH_Number)().FirstOrDefault()?.Value
        ' An existing single volatile value wins over the default start position.
        If VolatileDataCount = 1 AndAlso value.HasValue Then
          slider.SetSliderValue(CDec(value.Value))
        End If
        source = slider
      End If

      If source IsNot Nothing Then
        ' The nickname set above (parameter Name for a slider, empty for a value list) is captured
        ' and written back after a successful connection, then the new source is expired so it
        ' computes.
        Dim originalNickName = source.NickName
        If ConnectNewObject(source) Then
          source.NickName = originalNickName
          source.ExpireSolution(True)
        End If
      End If
    End Sub

#End Region

#Region "IO"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' UseDegrees is saved only for angle parameters; its presence in the file is what marks the
      ' parameter as an angle parameter on load.
      If AngleParameter Then
        writer.SetBoolean("UseDegrees", UseDegrees)
      End If
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Fields are set directly so the UseDegrees setter does not rewrite Description.
      ' AngleParameter becomes true only when the key is found, and m_useDegrees stays False if it
      ' is missing.
      m_useDegrees = False
      m_angleParameter = reader.TryGetBoolean("UseDegrees", m_useDegrees)
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class

End Namespace
