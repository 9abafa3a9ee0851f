' Implements a parameter holding double-precision numbers: it converts incoming Double, Int32 and
' integer or double variants, and lets persistent values be typed, picked or post-processed
' through its context menu. An angle flag and a degrees/radians mode are shared by the menu
' builders, the state tags, the slider and value-list builders and serialization. Toggling the
' mode from the menu converts every persistent value and rewrites the description. An optional
' list of named values, stored for angles as multiples of π, adds pick items to the menu and seeds
' a new value list or number slider created through the connect-source menu.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a collection of double-precision floating point values.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

#Region " Named Value Class "

    ''' <summary>
    ''' Immutable label/number pair. When the owning parameter is an angle, Value is a multiple of π
    ''' radians, so 0.5 means a right angle.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(name As String, value As Double)
        Me.Name = name
        Me.Value = value
      End Sub

      Public ReadOnly Property Name As String
      Public ReadOnly Property Value As Double

      ''' <summary>
      ''' Builds a menu or list entry. Key is the visible label. Value carries the text expression
      ''' given to a value list, and the number in the parameter's current unit, which is what gets
      ''' stored and compared.
      ''' </summary>
      Public Function ToKeyValuePair(angle As Boolean, degrees As Boolean) As KeyValuePair(Of String, (String, Double))
        Dim pair As New KeyValuePair(Of String, (String, Double))(Me.Name, (Me.Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture), Me.Value))
        If angle Then
          Dim ratioError As Double = Double.NaN
          ' The ratio feeds only the text expressions below. ratioError is not read afterwards.
          Dim fraction As (Double, Double) = GH_Convert.ToRatio(Me.Value, ratioError, 3600UL)
          If degrees Then
            ' For Value 0.5 the label is "90°" and the number is 90. If ToRatio yields (1, 2), the
            ' expression is "1 / 2 * 180".
            pair = New KeyValuePair(Of String, (String, Double))(String.Format("{0}°", Math.Round(Me.Value * 180, 10)), (String.Format("{0} / {1} * 180", fraction.Item1, fraction.Item2), Me.Value * 180))
          Else
            ' Radian mode keeps the fraction in the label, so 0.5 becomes about 1.5708 (0.5·π)
            ' with the label "1/2 * Pi ㎭".
            pair = New KeyValuePair(Of String, (String, Double))(String.Format("{0}/{1} * Pi ㎭", fraction.Item1, fraction.Item2), (String.Format("{0} / {1} * Pi", fraction.Item1, fraction.Item2), Me.Value * Math.PI))
          End If
        Else
          ' The label uses default formatting, while the expression keeps the "R" invariant form
          ' so a value list evaluates back to the exact same double.
          pair = New KeyValuePair(Of String, (String, Double))(String.Format("{0}", Me.Value), (Me.Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture), Me.Value))
        End If

        If String.IsNullOrEmpty(Me.Name) Then
          Return pair
        End If

        ' A named entry wraps the unit label, for example "Right (90°)". The expression and number
        ' are unchanged.
        Return New KeyValuePair(Of String, (String, Double))(String.Format("{0} ({1})", Me.Name, pair.Key), pair.Value)
      End Function
    End Structure

#End Region 'Named Value Class

#Region " Private Constant Value Members "

    ''' <summary>
    ''' Nothing until the first AddNamedValue, and set back to Nothing by ClearNamedValues. Read it
    ''' only behind HasNamedValues or a Nothing check.
    ''' </summary>
    Private m_namedValues As List(Of NamedValue)

#End Region 'Private Constant Value Members

#Region " Private Field Members "

    ''' <summary>
    ''' Set through AngleParameter or by Read, which turns it on exactly when the stored file
    ''' contains a UseDegrees entry.
    ''' </summary>
    Private m_angleParameter As Boolean = False
    Private m_useDegrees As Boolean = False

#End Region 'Private Field Members

#Region " Instantiate Class "
    ''' <summary>
    ''' Initializes a new instance of the Param_Number class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
    End Sub

    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number
    End Function

    ''' <summary>
    ''' Attempt to construct a data instance from a random object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <returns>Data instance on success, Nothing on failure.</returns>
    Protected Overrides Function PreferredCast(data As Object) As GH_Number
      ' Only boxed Double and Int32 are handled here. Every other type returns Nothing.
      If TypeOf data Is Double Then
        Return New GH_Number(DirectCast(data, Double))
      ElseIf TypeOf data Is Int32 Then
        Return New GH_Number(CType(DirectCast(data, Int32), Double))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Prompting for a single value is not supported.
    ''' </summary>
    ''' <param name="value">Parameter default value.</param>
    ''' <returns>GH_GetterResult.cancel</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      ' Cancelling means values are entered only through the menu text items, never through a
      ' viewport prompt.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompting for multiple values is not supported.
    ''' </summary>
    ''' <param name="value">Currently selected value list.</param>
    ''' <returns>GH_GetterResult.cancel</returns>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

#Region "Supported Types"

    ''' <summary>
    ''' Wraps the supplied GH_Number into a GH_Variant structure.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
      ' A Nothing number becomes an empty variant rather than a zero.
      Return If(T Is Nothing, New GH_Variant, New GH_Variant(T.Value))
    End Function

    ''' <summary>
    ''' Attempts to convert a GH_Variant into a GH_Number.
    ''' </summary>
    ''' <returns>A number on success, Nothing otherwise.</returns>
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Number
      ' Only integer and double variants convert. Any other variant type yields Nothing.
      Select Case var.Type
        Case GH_VariantType.int
          Return New GH_Number(CType(var._Int, Double))
        Case GH_VariantType.double
          Return New GH_Number(var._Double)
        Case Else
          Return Nothing
      End Select
    End Function

#End Region

#Region " I/O "

    Public Property AngleParameter As Boolean
      Get
        Return m_angleParameter
      End Get
      Set(value As Boolean)
        m_angleParameter = value
      End Set
    End Property

    Public Property UseDegrees As Boolean
      Get
        Return m_useDegrees
      End Get
      Set
        ' Acts only on a real change, so setting the same mode twice cannot double-rewrite the
        ' description.
        If m_useDegrees <> Value Then
          m_useDegrees = Value
          If Value Then
            ' Both lowercase and capitalised spellings are swapped so the description reads
            ' correctly in the new unit. Other text is left as is.
            Description = Description.Replace("radians", "degrees")
            Description = Description.Replace("Radians", "Degrees")
          Else
            Description = Description.Replace("degrees", "radians")
            Description = Description.Replace("Degrees", "Radians")
          End If
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        ' The degrees tag appears only when both flags are set. A radian angle parameter shows no
        ' extra tag.
        If AngleParameter Then
          If UseDegrees Then
            Dim degrees As New GH_StateTag_Degrees
            tags.Add(degrees)
          End If
        End If
        Return tags
      End Get
    End Property

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property

#End Region

#Region " Menu Destination "

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      ' Without named values the inherited menu is used unchanged. Otherwise the same kind of menu
      ' is rebuilt here so the named entries can sit between the data-management and value-entry
      ' sections.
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
        GH_DocumentObject.Menu_AppendSeparator(menu)
        ' Named picks only make sense when the user owns the value: no incoming wires, and the
        ' parameter is an input or floating.
        If SourceCount = 0 AndAlso (Kind = GH_ParamKind.input OrElse Kind = GH_ParamKind.floating) Then
          Dim currentValue As Double = Double.NaN
          ' currentValue stays NaN unless there is exactly one persistent value. NaN never
          ' compares equal, so then no entry is checked.
          If SourceCount = 0 AndAlso PersistentDataCount = 1 Then
            Dim val As GH_Number = PersistentData.FirstItem(True)
            If val IsNot Nothing Then
              currentValue = val.Value
            End If
          End If
          For Each nv As NamedValue In m_namedValues
            Dim pair = nv.ToKeyValuePair(Me.AngleParameter, Me.UseDegrees)
            ' The check mark compares against the number already converted to degrees or radians,
            ' matching how persistent data is stored in the current mode.
            Dim item = GH_DocumentObject.Menu_AppendItem(menu, pair.Key, New EventHandler(AddressOf Menu_NamedValueClicked), SourceCount = 0, pair.Value.Item2 = currentValue)
            item.Tag = pair
          Next
        End If
        Dim item1 = Menu_CustomSingleValueItem()
        If item1 Is Nothing Then
          Menu_AppendPromptOne(menu)
        Else
          ' The custom editors keep their own enabled state but are always greyed out while wires
          ' feed the parameter.
          item1.Enabled = item1.Enabled And SourceCount = 0
          menu.Items.Add(item1)
        End If
        Dim item2 = Menu_CustomMultiValueItem()
        If item2 Is Nothing Then
          Me.Menu_AppendPromptMore(menu)
        Else
          item2.Enabled = item2.Enabled And SourceCount = 0
          menu.Items.Add(item2)
        End If
        GH_DocumentObject.Menu_AppendSeparator(menu)
        Menu_AppendDestroyPersistent(menu)
        Menu_AppendInternaliseData(menu)
        Menu_AppendExtractParameter(menu)
        Menu_AppendExpression(menu)
      End If

      ' The Degrees toggle is added for every angle parameter, with or without named values, and
      ' moved to sit among the Simplify, Graft, Flatten and Reverse items.
      If Me.AngleParameter Then
        GH_DocumentObject.Menu_MoveItem(GH_DocumentObject.Menu_AppendItem(menu, "Degrees", New EventHandler(AddressOf Menu_DegreesClicked), My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees), "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub

    Private Sub Menu_NamedValueClicked(sender As Object, e As EventArgs)
      Dim item = TryCast(sender, ToolStripMenuItem)
      ' Ignores clicks whose Tag is not the pair stored by AppendAdditionalMenuItems.
      If item Is Nothing OrElse item.Tag Is Nothing OrElse TypeOf item.Tag IsNot KeyValuePair(Of String, (String, Double)) Then Return

      Dim pair = DirectCast(item.Tag, KeyValuePair(Of String, (String, Double)))
      RecordUndoEvent(String.Concat("Set: ", pair.Key))
      ' Replaces all persistent data with the single picked number, already in the current unit.
      PersistentData.Clear()
      PersistentData.Append(New GH_Number(pair.Value.Item2))

      ExpireSolution(True)
    End Sub

    Private Sub Menu_DegreesClicked(sender As Object, e As EventArgs)
      If Me.UseDegrees Then
        RecordUndoEvent("Use Radians")
      Else
        RecordUndoEvent("Use Degrees")
      End If

      ' The mode is flipped before the loop, so each value converts into the new unit and the
      ' angle itself is kept.
      Me.UseDegrees = Not Me.UseDegrees
      For Each v As GH_Number In PersistentData
        If v IsNot Nothing Then
          If Me.UseDegrees Then
            ' For example, 1.5708 becomes about 90 when switching to degrees, and 90 becomes about
            ' 1.5708 when switching back. Nothing entries are skipped.
            v.Value = RhinoMath.ToDegrees(v.Value)
          Else
            v.Value = RhinoMath.ToRadians(v.Value)
          End If
        End If
      Next

      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim val As String = ""
      ' The text box is prefilled only when there is exactly one persistent value. Otherwise it
      ' starts empty.
      If Me.PersistentDataCount = 1 Then
        Dim v As GH_Number = PersistentData.FirstItem(False)
        If v IsNot Nothing Then
          val = v.ToString()
        End If
      End If

      Dim item As New ToolStripMenuItem($"Set {Me.TypeName}")
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, val, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)

      Return item
    End Function

    Protected Sub Menu_SingleDoubleValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Empty text is shown as neutral, not as an error.
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      Dim str As String = text
      Dim val As Double = 0.0
      ' Parsing uses the same secondary conversion as the Enter handler, so red text predicts that
      ' Enter would store nothing.
      If GH_Convert.ToDouble(str, val, GH_Conversion.Secondary) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub

    Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim text As String = sender.Text
          ' The expression is rewritten to its interface form and written back, so the box shows
          ' what was actually parsed.
          text = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(text)
          sender.Text = text
          e.Handled = True

          ' Data is cleared before parsing, so unparsable input leaves the parameter empty rather
          ' than keeping the old value.
          PersistentData.Clear()

          Dim val As Double
          If GH_Convert.ToDouble(text, val, GH_Conversion.Secondary) Then
            PersistentData.Append(New GH_Number(val))
          End If
          OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' Exact equality means Shift alone or Control alone closes the whole menu. Plain Enter
          ' leaves it open for further edits.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If

          ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Me.Menu_CreateMultilineTextEditItem()
    End Function

#End Region

#Region " Documentation "
    ''' <summary>
    ''' Provides an Embedded Help solution for users and developers.
    ''' </summary>
    ''' <returns>An HTML string.</returns>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {
        .Title = "Double parameter",
        .Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). Double parameters are capable of storing persistent data. You can set " &
        "the persistent records through the parameter menu.",
        .ContactURI = "https://forum.example/"
      }
      help.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Environment.NewLine &
                     "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      help.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return help.HtmlFormat()
    End Function
#End Region

#Region " Value List Integration "

    Public Sub AddNamedValue(name As String, value As Double)
      ' The list is created lazily. Later entries are appended, so menu and snap order follows
      ' call order.
      If m_namedValues Is Nothing Then m_namedValues = New List(Of NamedValue)
      ' An unnamed value replaces every existing entry with the same number, named or not.
      ' Double.Equals treats NaN as equal to NaN, so repeated NaN entries collapse too.
      If String.IsNullOrEmpty(name) Then
        For i As Int32 = m_namedValues.Count - 1 To 0 Step -1
          If value.Equals(m_namedValues(i).Value) Then m_namedValues.RemoveAt(i)
        Next
      Else
        ' A named value replaces entries whose name matches ignoring case. Adding ("Half", 0.5)
        ' then ("half", 0.25) leaves one entry, "half" = 0.25, moved to the end.
        For i As Int32 = m_namedValues.Count - 1 To 0 Step -1
          If name.Equals(m_namedValues(i).Name, StringComparison.OrdinalIgnoreCase) Then m_namedValues.RemoveAt(i)
        Next
      End If
      m_namedValues.Add(New NamedValue(name, value))
    End Sub

    Public Sub ClearNamedValues()
      ' Dropping the list, rather than clearing it, makes HasNamedValues false and hides all
      ' named-value menu items.
      m_namedValues = Nothing
    End Sub

    Public ReadOnly Property HasNamedValues As Boolean
      Get
        If m_namedValues Is Nothing Then Return False
        Return m_namedValues.Count > 0
      End Get
    End Property

    Friend Sub PopulateValueList(list As GH_ValueList)
      ' Requires named values to exist. The current value is only known when exactly one volatile
      ' item is present, and is compared in the current unit.
      Dim argumentValue As Double? = If(VolatileDataCount = 1, VolatileData.AllData(True).OfType(Of GH_Number).FirstOrDefault?.Value, Nothing)
      For Each nv As NamedValue In m_namedValues
        Dim pair = nv.ToKeyValuePair(Me.AngleParameter, Me.UseDegrees)
        Dim liitem = New GH_ValueListItem(pair.Key, pair.Value.Item1)
        ' Every entry equal to the current value is selected, including duplicates produced by
        ' different names.
        If argumentValue.HasValue AndAlso argumentValue.Value = pair.Value.Item2 Then
          liitem.Selected = True
        End If
        list.ListItems.Add(liitem)
      Next

      ' The first item is selected only when no current value was known. A known value that
      ' matches no entry leaves nothing selected.
      If Not argumentValue.HasValue AndAlso
         list.ListItems.Count > 0 Then list.ListItems(0).Selected = True
    End Sub

    Friend Sub PopulateNumberSlider(slider As GH_NumberSlider)
      ' Defaults give a 0–1 float slider with three decimals. The angle branch overrides them.
      slider.Slider.Type = GH_SliderAccuracy.Float
      slider.Slider.DecimalPlaces = 3
      slider.Slider.Minimum = 0D
      slider.Slider.Maximum = 1D

      ' Angle sliders always run from 0 to 360 with one decimal place and snap at 0, 90, 180, 270
      ' and 360.
      If AngleParameter Then
        slider.SetSliderValue(0D)
        slider.Slider.DecimalPlaces = 1
        slider.Slider.Minimum = 0D
        slider.Slider.Maximum = 360D
        slider.Slider.SetSnapRanges(Enumerable.Range(0, 5).Select(Function(x) New SliderSnapRange(CDec(x * 90))))
        If UseDegrees Then
          slider.NickName = "Degrees"
        Else
          slider.NickName = "Radians"
          ' In radian mode the slider still shows degrees, and the expression converts its output,
          ' so 90 leaves the slider as about 1.5708.
          slider.Expression = "x / 180 * Pi"
        End If

        If HasNamedValues Then
          ' Named values replace the quarter-turn snaps. Each multiple of π is scaled by 180 to
          ' degrees, so 0.5 snaps at 90.
          slider.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(CDec(x.Value * 180.0))))
        End If
      Else
        slider.SetSliderValue(CDec(0.5))

        If HasNamedValues Then
          slider.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(CDec(x.Value))))
        End If
      End If

      ' A single volatile value overrides the default slider position. With zero or several values
      ' the default is kept.
      Dim double_value As Double? = Enumerable.OfType(Of GH_Number)(Me.VolatileData.AllData(True)).FirstOrDefault()?.Value
      If Me.VolatileDataCount = 1 AndAlso double_value IsNot Nothing Then
        slider.SetSliderValue(CDec(CObj(double_value)))
      End If
    End Sub

    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)

      ' This slider identifier is the same one declared in the autocomplete attribute on the
      ' class.
      Dim proxySlider As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}"))
      Dim itemSlider = GH_DocumentObject.Menu_AppendItem(menu, proxySlider.Desc.Name, New EventHandler(AddressOf Menu_AppendConnectSource), proxySlider.Icon)
      itemSlider.Tag = proxySlider

      ' The value-list source is offered only when named values exist, which also meets
      ' PopulateValueList's need for a non-empty list.
      If HasNamedValues Then
        Dim proxyValueList As IGH_ObjectProxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}"))
        Dim itemValueList = GH_DocumentObject.Menu_AppendItem(menu, proxyValueList.Desc.Name, New EventHandler(AddressOf Menu_AppendConnectSource), proxyValueList.Icon)
        itemValueList.Tag = proxyValueList
      End If
    End Sub

    Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)
      Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      Dim proxyObject As IGH_ObjectProxy = TryCast(If(item Is Nothing, Nothing, item.Tag), IGH_ObjectProxy)

      If proxyObject Is Nothing Then Return

      Dim newObject As IGH_DocumentObject = Nothing

      If proxyObject.Guid = New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}") Then
        Dim valueList As New GH_ValueList()
        ' The empty nickname and cleared items leave the list showing only the entries built from
        ' this parameter.
        valueList.NickName = String.Empty
        valueList.ListItems.Clear()
        Me.PopulateValueList(valueList)
        newObject = valueList
      ElseIf proxyObject.Guid = New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}") Then
        Dim slider As New GH_NumberSlider()
        ' Angle parameters later overwrite this with "Degrees" or "Radians" inside
        ' PopulateNumberSlider.
        slider.NickName = Me.Name

        Me.PopulateNumberSlider(slider)

        newObject = slider
      End If

      If newObject IsNot Nothing Then
        ' The nickname is captured before connecting and reapplied after a successful connect, so
        ' the connection step cannot leave a different name in place.
        Dim nickname As String = newObject.NickName
        If Me.ConnectNewObject(newObject) Then
          newObject.NickName = nickname
          newObject.ExpireSolution(True)
        End If
      End If
    End Sub

#End Region

#Region " I/O "

    ''' <summary>
    ''' Allows the parameter to override the component's guid.
    ''' Obviously this is hideously dangerous. This function
    ''' should *never* be used in externally developed compilations.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The key is written only for angle parameters. Its presence is what Read uses to restore
      ' the angle flag.
      If Me.AngleParameter Then writer.SetBoolean("UseDegrees", Me.UseDegrees)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Fields are set directly, bypassing the UseDegrees setter, so reading never rewrites the
      ' description. TryGetBoolean's success sets the angle flag, and its output sets the unit
      ' mode.
      Me.m_useDegrees = False
      Me.m_angleParameter = reader.TryGetBoolean("UseDegrees", Me.m_useDegrees)
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
