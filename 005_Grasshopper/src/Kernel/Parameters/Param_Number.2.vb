' Defines a floating point number parameter that can check collected values against a range, act
' as an angle in degrees or radians, and offer named preset values. After the base class collects
' volatile data, OnVolatileDataCollected checks each number against Minimum and Maximum and,
' depending on Validate, culls, clamps, wraps or mirrors it, then posts runtime messages. In angle
' mode the bounds and named values are fractions of a full turn, scaled to degrees or radians
' wherever they meet real numbers. Named values feed the context menu, a generated value list and
' snap points on a generated slider. Write and Read persist the range, the validation mode and the
' degree setting, leaving out defaults.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Rhino

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Provides a Number parameter
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
    Partial Public Class Param_Number
        Inherits GH_ExpressionParam(Of GH_Number)

        ''' <summary>
        ''' Initializes a new instance of the Param_Number class.
        ''' </summary>
        Public Sub New()
            ' Infinite bounds mean every number passes, so OnVolatileDataCollected returns before
            ' scanning any data until a finite bound is set.
            MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
            Minimum = Double.NegativeInfinity
            Maximum = Double.PositiveInfinity
            m_angleParameter = False
            m_useDegrees = False
        End Sub

        Protected Overrides Function InstantiateT() As GH_Number
            Return New GH_Number()
        End Function
        Protected Overrides Function PreferredCast(data As Object) As GH_Number
            ' Only Double and Int32 are converted here, and an Int32 is widened to a double; any
            ' other type yields Nothing.
            If TypeOf data Is Double Then Return New GH_Number(CType(data, Double))
            If TypeOf data Is Int32 Then Return New GH_Number(CType(data, Int32))
            Return Nothing
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
            ' There is no interactive getter for numbers, so prompting always reports a cancel and
            ' leaves the value untouched.
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
            ' A missing number becomes an empty variant rather than raising an error.
            If T Is Nothing Then Return New GH_Variant()
            Return New GH_Variant(T.Value)
        End Function
        Protected Overrides Function ConvertVar2T([var] As GH_Variant) As GH_Number
            ' Only integer and double variants map back to a number; any other variant type gives
            ' Nothing.
            Select Case [var].Type
            Case GH_VariantType.int
                Return New GH_Number([var]._Int)
            Case GH_VariantType.[double]
                Return New GH_Number([var]._Double)
            Case Else
                Return Nothing
            End Select
        End Function
        Protected Overrides Sub OnVolatileDataCollected()
            MyBase.OnVolatileDataCollected()
            ' With no validator set, nothing is checked, so out-of-range and NaN values pass
            ' silently.
            If Validate = Validator.None Then Return

            Dim range = (Minimum, Maximum)
            ' When both bounds are infinite every number is in range, so the scan is skipped.
            If Double.IsNegativeInfinity(range.Item1) AndAlso Double.IsPositiveInfinity(range.Item2) Then Return  'All numbers are valid in this range

            ' In angle mode the bounds are in turns and are scaled into the data's unit, so with
            ' Minimum 0 and Maximum 0.5 the checked range is [0, 180] in degrees or [0, π] in
            ' radians.
            If AngleParameter Then
                If UseDegrees Then
                    range.Item1 *= 360.0
                    range.Item2 *= 360.0
                Else
                    range.Item1 *= Math.PI * 2
                    range.Item2 *= Math.PI * 2
                End If
            End If

            Dim has_nan = False
            Dim has_outof_range = False
            For Each list In m_data.Branches
                For i = 0 To list.Count - 1
                    Dim item = list(i)
                    ' Null entries are skipped here and are left in place to keep list lengths
                    ' intact.
                    If item Is Nothing Then Continue For
                    ' NaN fails both comparisons, so it never counts as out of range and falls
                    ' through to the NaN check below.
                    If item.Value < range.Item1 OrElse item.Value > range.Item2 Then
                        'Data is outside range
                        has_outof_range = True
                        Select Case Validate
                        Case Validator.None
                            Continue For
                        Case Validator.Warning
                            Continue For
                        Case Validator.Cull
                            ' Culling writes Nothing into the slot instead of removing it, so
                            ' indices and branch lengths stay unchanged.
                            list(i) = Nothing
                            Continue For
                        Case Validator.Clamp
                            ' For example, with range [0, 10], 13 becomes 10 and -3 becomes 0.
                            list(i) = New GH_Number(Clamp(item.Value, range.Item1, range.Item2))
                            Continue For
                        Case Validator.Wrap
                            list(i) = New GH_Number(Wrap(item.Value, range.Item1, range.Item2))
                            Continue For
                        Case Validator.Mirror
                            list(i) = New GH_Number(Mirror(item.Value, range.Item1, range.Item2))
                            Continue For
                        Case Else
                            Continue For
                        End Select
                    End If

                    ' An out-of-range value has already gone to Continue For, so only in-range
                    ' numbers and NaN get here.
                    If Double.IsNaN(item.Value) Then
                        has_nan = True
                        If Validate = Validator.Cull Then
                            list(i) = Nothing
                        End If
                    End If
                Next
            Next

            If has_nan Then
                ' NaN produces an error under every validator, but only Cull removes the value.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"{Name} value is invalid.")
            End If

            If has_outof_range Then
                If AngleParameter Then
                    ' The message shows the unscaled bounds through FormatTurns, so the text
                    ' matches the user's degree or radian setting.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"{Name} is out of range. Valid range is [{GH_Format.FormatTurns(Minimum, UseDegrees, False)} .. {GH_Format.FormatTurns(Maximum, UseDegrees, False)}]")
                Else
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"{Name} is out of range. Valid range is [{GH_Format.FormatDouble(Minimum)} .. {GH_Format.FormatDouble(Maximum)}]")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Selects what happens to out-of-range numbers; it is written to and read from file as an
        ''' integer.
        ''' </summary>
        Friend Property Validate As Validator

        Private Shared Function Clamp(value As Double, lower As Double, upper As Double) As Double
            ' NaN passes through unchanged, and infinite inputs snap to the matching bound.
            If (Double.IsNaN(value)) Then Return value
            If (Double.IsNegativeInfinity(value)) Then Return lower
            If (Double.IsPositiveInfinity(value)) Then Return upper
            If (value < lower) Then Return lower
            If (value > upper) Then Return upper
            Return value
        End Function
        ''' <summary>
        ''' Maps an out-of-range value back into [lower, upper] periodically; NaN passes through and
        ''' infinities snap to the matching bound.
        ''' </summary>
        Private Shared Function Wrap(value As Double, lower As Double, upper As Double) As Double
            If (Double.IsNaN(value)) Then Return value
            If (Double.IsNegativeInfinity(value)) Then Return lower
            If (Double.IsPositiveInfinity(value)) Then Return upper


            Dim lowerInfinity = Double.IsInfinity(lower)
            Dim upperInfinity = Double.IsInfinity(upper)

            If (lowerInfinity AndAlso upperInfinity) Then
                Return value 'Both lower and upper are infinity so value is always valid
            ElseIf (upperInfinity AndAlso Not lowerInfinity) Then
                If (value < lower) Then
                    Return lower + (lower - value)
                Else
                    Return value
                End If
            ElseIf (lowerInfinity AndAlso Not upperInfinity) Then
                If (value > upper) Then
                    Return upper - (value - upper)
                Else
                    Return value
                End If
            End If

            ' Both bounds are finite here. A zero-width range collapses every value onto lower,
            ' which also avoids a Mod by zero.
            Dim d = upper - lower
            If (d = 0) Then Return lower
            ' VB Mod keeps the sign of the dividend, so a negative remainder is shifted up by one
            ' period. With range [0, 10], 13 gives 3, and -3 gives -3 then 7.
            Dim m = (value - lower) Mod d
            If (m < 0) Then
                m += d
            End If
            Return m + lower
        End Function
        ''' <summary>
        ''' Reflects a value back and forth between the bounds like a triangle wave; NaN passes
        ''' through and infinities snap to the matching bound.
        ''' </summary>
        Private Shared Function Mirror(value As Double, lower As Double, upper As Double) As Double
            If (Double.IsNaN(value)) Then Return value
            If (Double.IsNegativeInfinity(value)) Then Return lower
            If (Double.IsPositiveInfinity(value)) Then Return upper

            Dim lowerInfinity = Double.IsInfinity(lower)
            Dim upperInfinity = Double.IsInfinity(upper)
            ' With one bound infinite there is no period, so the value is reflected once about the
            ' finite bound, for example lower 0 turns -4 into 4.
            If (lowerInfinity AndAlso upperInfinity) Then
                Return value
            ElseIf (upperInfinity AndAlso Not lowerInfinity) Then
                If (value < lower) Then
                    Return lower + (lower - value)
                Else
                    Return value
                End If
            ElseIf (lowerInfinity AndAlso Not upperInfinity) Then
                If (value > upper) Then
                    Return upper - (value - upper)
                Else
                    Return value
                End If
            End If

            Dim t = (value - lower)
            Dim d = upper - lower
            If (d = 0) Then Return lower
            ' The offset is measured in range widths and reduced modulo 2, so one full
            ' back-and-forth cycle is two widths.
            Dim m = t / d
            m = m Mod 2.0
            If m < 0.0 Then m += 2.0
            ' The second half of the cycle runs backwards. With range [0, 10], 13 gives m = 1.3,
            ' which folds to 0.7 and returns 7; -3 gives -0.3, then 1.7, which folds to 0.3 and
            ' returns 3.
            If m > 1.0 Then m = -m + 2.0
            Return lower + m * d
        End Function

        ''' <summary>
        ''' Lower bound checked by OnVolatileDataCollected; in angle mode it is a fraction of a full
        ''' turn. Negative infinity means no lower bound.
        ''' </summary>
        Friend Property Minimum As Double

        ''' <summary>
        ''' Upper bound, in the same units as Minimum; positive infinity means no upper bound.
        ''' </summary>
        Friend Property Maximum As Double

        ''' <summary>
        ''' Marks the values as angles; this turns on turn-based range scaling, the Degrees menu
        ''' toggle and angle labels for named values.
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
                ' Setting the current value again returns early, so the description is only
                ' rewritten on a real change.
                If (Me.m_useDegrees = value) Then
                    Return
                End If
                Me.m_useDegrees = value
                If (value) Then
                    ' Both lower-case and capitalised words are swapped so the description keeps
                    ' naming the active unit.
                    Me.Description = Me.Description.Replace("radians", "degrees")
                    Me.Description = Me.Description.Replace("Radians", "Degrees")
                    Return
                End If
                Me.Description = Me.Description.Replace("degrees", "radians")
                Me.Description = Me.Description.Replace("Degrees", "Radians")
            End Set
        End Property

        ' Additional UI condiments for the compact mode
        Public Overrides ReadOnly Property StateTags As GH_StateTagList
            Get
                Dim alist = MyBase.StateTags

                ' The degrees tag only shows when the parameter is an angle and degrees are
                ' active; radians show no tag.
                If AngleParameter AndAlso UseDegrees Then
                    Dim dg As New GH_StateTag_Degrees
                    alist.Add(dg)
                End If

                Return alist
            End Get
        End Property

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

        ''' <summary>
        ''' Holds a preset value with an optional label. For angle parameters, Value is a fraction
        ''' of a full turn.
        ''' </summary>
        Private Structure NamedValue
            Public ReadOnly Name As String
            Public ReadOnly Value As Double
            Public Sub New(name As String, value As Double)
                Me.Name = name
                Me.Value = value
            End Sub
            ''' <summary>
            ''' Returns the menu label as the key and, as the value, a pair of the text a value list
            ''' should hold and the number to store or compare against.
            ''' </summary>
            Public Function ToKeyValuePair(angle As Boolean, degrees As Boolean) As KeyValuePair(Of String, (String, Double))
                ' The default text uses the round-trip "R" format with invariant culture, so it
                ' parses back to the exact double whatever the locale.
                Dim label As KeyValuePair(Of String, (String, Double)) = New KeyValuePair(Of String, (String, Double))(Name, (Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture), Value))

                If angle Then
                    Dim ratio As Double = Double.NaN
                    If degrees Then
                        ' Degrees are shown as a fraction from GH_Convert.ToRatio with 3600 passed
                        ' as its limit; for Value 0.25, if the ratio comes back as 90 over 1, the
                        ' label is "90°", the text "90" and the number 90.
                        Dim n_ = GH_Convert.ToRatio(Value * 360, ratio, 3600UL)
                        If n_.Item1 = 0 OrElse n_.Item2 = 1 Then
                            label = New KeyValuePair(Of String, (String, Double))($"{n_.Item1}°", ($"{n_.Item1}", Value * 360.0))
                        Else
                            label = New KeyValuePair(Of String, (String, Double))($"{n_.Item1}/{n_.Item2}°", ($"{n_.Item1}/{n_.Item2}", Value * 360.0))
                        End If
                    Else
                        ' Radians are expressed as a multiple of π. Value 0.25 doubles to 0.5, so
                        ' a ratio of 1 over 2 gives "1/2 π㎭", the text "1/2*Pi" and the number
                        ' π/2.
                        Dim n_ = GH_Convert.ToRatio(Value * 2, ratio, 3600UL)
                        If n_.Item1 = 0 OrElse n_.Item2 = 1 Then
                            label = New KeyValuePair(Of String, (String, Double))($"{n_.Item1} π㎭", ($"{n_.Item1}*Pi", Value * Math.PI * 2))
                        Else
                            label = New KeyValuePair(Of String, (String, Double))($"{n_.Item1}/{n_.Item2} π㎭", ($"{n_.Item1}/{n_.Item2}*Pi", Value * Math.PI * 2))
                        End If
                    End If
                Else
                    ' Outside angle mode the label uses the culture-dependent default formatting,
                    ' while the text keeps the invariant "R" form built above.
                    label = New KeyValuePair(Of String, (String, Double))($"{Value}", (label.Value.Item1, Value))
                End If

                If String.IsNullOrEmpty(Name) Then
                    Return label
                Else
                    ' A named entry wraps the numeric label, for example "Right (90°)"; an empty
                    ' name shows only the number.
                    Return New KeyValuePair(Of String, (String, Double))($"{Name} ({label.Key})", label.Value)
                End If
            End Function
        End Structure

        ''' <summary>
        ''' Without named values the base menu is used unchanged; otherwise the menu is rebuilt item
        ''' by item so the named values sit between the structural options and the set-value
        ''' prompts.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
            If (Not HasNamedValues) Then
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

                ' Named values are offered only when the parameter has no sources and is an input
                ' or floating parameter, because persistent data is ignored once wires are
                ' connected.
                If SourceCount = 0 AndAlso (Me.Kind = GH_ParamKind.input OrElse Me.Kind = GH_ParamKind.floating) Then
                    Dim currentValue As Double = Double.NaN
                    ' Only a single persistent number counts as the current value; with zero or
                    ' several, currentValue stays NaN and no named item is checked.
                    If SourceCount = 0 AndAlso PersistentDataCount = 1 Then
                        Dim number = PersistentData.FirstItem(True)
                        If number IsNot Nothing Then currentValue = number.Value
                    End If

                    For Each value In m_namedValues
                        Dim v = value.ToKeyValuePair(AngleParameter, UseDegrees)
                        ' The checkmark uses exact double equality between the scaled preset and
                        ' the stored number, and the whole pair is kept on the Tag for
                        ' Menu_NamedValueClicked.
                        Dim item = GH_DocumentObject.Menu_AppendItem(menu, v.Key, AddressOf Menu_NamedValueClicked, SourceCount = 0, v.Value.Item2 = currentValue)
                        item.Tag = v
                    Next
                End If

                Dim single_item As ToolStripMenuItem = Menu_CustomSingleValueItem()
                If single_item Is Nothing Then
                    Menu_AppendPromptOne(menu)
                Else
                    ' A custom item keeps its own disabled state and is also disabled whenever a
                    ' source is connected.
                    single_item.Enabled = single_item.Enabled And Me.SourceCount = 0 'disable item if it has a source
                    menu.Items.Add(single_item)
                End If

                Dim multiple_item As ToolStripMenuItem = Menu_CustomMultiValueItem()
                If multiple_item Is Nothing Then
                    Menu_AppendPromptMore(menu)
                Else
                    multiple_item.Enabled = multiple_item.Enabled And Me.SourceCount = 0 'disable item if it has a source
                    menu.Items.Add(multiple_item)
                End If

                GH_DocumentObject.Menu_AppendSeparator(menu)
                Menu_AppendDestroyPersistent(menu)
                Menu_AppendInternaliseData(menu)
                Menu_AppendExtractParameter(menu)
                Menu_AppendExpression(menu)
            End If

            ' The Degrees toggle is added for angle parameters whether or not named values exist,
            ' and is moved relative to the named structural items.
            If AngleParameter Then
                Dim toggle_degrees = Menu_AppendItem(menu, "Degrees", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, UseDegrees)
                Menu_MoveItem(toggle_degrees, "Simplify", "Graft", "Flatten", "Reverse")
            End If
        End Sub
        Private Sub Menu_NamedValueClicked(sender As Object, e As EventArgs)
            Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If item IsNot Nothing AndAlso item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is KeyValuePair(Of String, (String, Double)) Then
                Dim kvp = CType(item.Tag, KeyValuePair(Of String, (String, Double)))
                ' The undo record is taken before the persistent data changes so undo restores the
                ' earlier value.
                RecordUndoEvent($"Set: {kvp.Key}")
                PersistentData.Clear()
                ' The stored number is already in the active unit, degrees or radians, because
                ' ToKeyValuePair scaled it.
                PersistentData.Append(New GH_Number(kvp.Value.Item2))
                ExpireSolution(True)
            End If
        End Sub

        Private Sub Menu_DegreesClicked(sender As Object, e As EventArgs)
            If UseDegrees Then
                RecordUndoEvent("Use Radians")
            Else
                RecordUndoEvent("Use Degrees")
            End If

            ' The flag flips first so the loops below convert toward the new unit.
            UseDegrees = Not UseDegrees

            ' Update numbers and values
            For Each n As GH_Number In PersistentData
                If n Is Nothing Then Continue For
                If UseDegrees Then
                    n.Value = RhinoMath.ToDegrees(n.Value)
                Else
                    n.Value = RhinoMath.ToRadians(n.Value)
                End If
            Next

            ' An output parameter's volatile values come from its owner, so they are converted in
            ' place and only downstream objects are expired instead of re-solving this parameter.
            If Me.Kind = GH_ParamKind.output Then
                For Each list In m_data.Branches
                    For index As Integer = 0 To list.Count - 1
                        Dim item = list(index)
                        If item Is Nothing Then Continue For
                        If UseDegrees Then
                            item.Value = RhinoMath.ToDegrees(item.Value)
                        Else
                            item.Value = RhinoMath.ToRadians(item.Value)
                        End If
                    Next
                Next
                ' The layout is refreshed so the degrees state tag appears or disappears.
                Attributes?.GetTopLevel.ExpireLayout()
                ExpireDownStreamObjects()
                OnPingDocument()?.NewSolution(False)
            Else
                ExpireSolution(True)
            End If
        End Sub

        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim item_text As String = ""
            ' The text box is prefilled only when exactly one persistent number exists; otherwise
            ' it starts empty.
            If PersistentDataCount = 1 Then
                Dim n As GH_Number = PersistentData.FirstItem(False)
                If n IsNot Nothing Then
                    item_text = n.ToString
                End If
            End If

            Dim item As New ToolStripMenuItem($"Set {TypeName}")
            ' Typing is checked by the text-changed handler and committed by the key-down handler.
            GH_DocumentObject.Menu_AppendTextItem(item.DropDown, item_text, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)
            Return item
        End Function
        Protected Sub Menu_SingleDoubleValueTextChanged(sender As GH_MenuTextBox, text As String)
            ' An empty box is shown in the normal colour; non-empty text turns red when it can't
            ' be parsed as a double.
            If text.Length = 0 Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
            Else
                Dim txt As String = text
                Dim val As Double = 0
                If (GH_Convert.ToDouble(txt, val, GH_Conversion.Secondary)) Then
                    sender.TextBoxItem.ForeColor = SystemColors.WindowText
                Else
                    sender.TextBoxItem.ForeColor = Color.Red
                End If
            End If
        End Sub
        Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
            Select Case e.KeyCode
            Case Keys.Enter
                Dim txt As String = sender.Text
                ' The text is rewritten through the expression syntax writer and put back in the
                ' box before it is parsed.
                txt = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(txt)
                sender.Text = txt
                e.Handled = True

                ' Persistent data is cleared before parsing, so text that fails to parse leaves
                ' the parameter with no persistent value.
                PersistentData.Clear()
                Dim val As Double = 0
                If GH_Convert.ToDouble(txt, val, GH_Conversion.Secondary) Then
                    PersistentData.Append(New GH_Number(val))
                End If
                OnObjectChanged(GH_ObjectEventType.PersistentData)

                ' The menu closes only when Shift or Control is held on Enter; a plain Enter
                ' leaves it open for more edits.
                If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
                    sender.CloseEntireMenuStructure()
                End If

                ExpireSolution(True)
            Case Keys.Escape
                sender.CloseEntireMenuStructure()
            End Select
        End Sub
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            ' Multiple values are entered through the base multiline text editor.
            Return Menu_CreateMultilineTextEditItem()
        End Function

        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' Assembles the HTML help page from a title, a description and three remarks.
            Dim H As New GH_HtmlFormatter(Me) With {
                .Title = "Double parameter",
                .Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). " +
                                "Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
                .ContactURI = "https://forum.example/"
            }

            H.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " + Environment.NewLine +
                       "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.",
                        GH_HtmlFormatterPalette.Black,
                        GH_HtmlFormatterPalette.White)

            H.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. " +
                        "When confronted with Strings, a textual evaluation is performed.",
                        GH_HtmlFormatterPalette.Black,
                        GH_HtmlFormatterPalette.White)

            H.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                        GH_HtmlFormatterPalette.Black,
                        GH_HtmlFormatterPalette.White)

            Return H.HtmlFormat()
        End Function

        ''' <summary>
        ''' Adds a preset value at the end of the list, so presets appear in the order they were
        ''' added.
        ''' </summary>
        Public Sub AddNamedValue(name As String, value As Double)
            If m_namedValues Is Nothing Then m_namedValues = New List(Of NamedValue)

            ' An unnamed value replaces any existing entry with the same number, whether named or
            ' not, so adding ("", 0.5) after ("Half", 0.5) leaves one unnamed 0.5.
            If String.IsNullOrEmpty(name) Then
                For i As Integer = m_namedValues.Count - 1 To 0 Step -1
                    If value.Equals(m_namedValues(i).Value) Then
                        m_namedValues.RemoveAt(i)
                    End If
                Next
            Else
                For i As Integer = m_namedValues.Count - 1 To 0 Step -1
                    ' A named value replaces any entry whose name matches ignoring case, so
                    ' "Right" overwrites "right" even if the number differs.
                    If name.Equals(m_namedValues(i).Name, StringComparison.OrdinalIgnoreCase) Then
                        m_namedValues.RemoveAt(i)
                    End If
                Next

            End If
            m_namedValues.Add(New NamedValue(name, value))
        End Sub
        Public Sub ClearNamedValues()
            ' Drops the list entirely; HasNamedValues treats Nothing as having no presets.
            m_namedValues = Nothing
        End Sub
        Public ReadOnly Property HasNamedValues As Boolean
            Get
                If m_namedValues Is Nothing Then Return False
                Return m_namedValues.Count > 0
            End Get
        End Property
        ''' <summary>
        ''' Expects named values to exist, because m_namedValues is iterated without a null check.
        ''' </summary>
        Friend Sub PopulateValueList(list As GH_ValueList)
            ' A current value is taken only when exactly one volatile item exists.
            Dim existingValue As Double? = If(VolatileDataCount <> 1, Nothing, VolatileData.AllData(True).OfType(Of GH_Number).FirstOrDefault()?.Value)

            For Each v In m_namedValues
                Dim v0 = v.ToKeyValuePair(AngleParameter, UseDegrees)
                Dim item As New GH_ValueListItem(v0.Key, v0.Value.Item1)
                ' Items whose scaled value exactly equals the current number are pre-selected.
                If existingValue.HasValue AndAlso existingValue.Value = v0.Value.Item2 Then
                    item.Selected = True
                End If
                list.ListItems.Add(item)
            Next

            ' When there is no single current value, the first item is selected. If a current
            ' value exists but matches nothing, no item is selected.
            If existingValue.HasValue = False AndAlso list.ListItems.Count > 0 Then
                list.ListItems(0).Selected = True
            End If
        End Sub
        Friend Sub PopulateNumberSlider(slider As GH_NumberSlider)
            slider.Slider.Type = GH_SliderAccuracy.Float
            slider.Slider.DecimalPlaces = 3
            ' Outside angle mode an infinite bound falls back to 0 or 1, giving a 0..1 slider with
            ' three decimals that starts at 0.5.
            slider.Slider.Minimum = CDec(If(Double.IsNegativeInfinity(Minimum), 0.0, Minimum))
            slider.Slider.Maximum = CDec(If(Double.IsPositiveInfinity(Maximum), 1.0, Maximum))

            If AngleParameter Then
                slider.SetSliderValue(0D)
                slider.Slider.DecimalPlaces = 1
                ' Angle sliders always run in degrees. Bounds in turns are multiplied by 360, and
                ' infinite bounds fall back to 0 and 360.
                slider.Slider.Minimum = CDec(If(Double.IsNegativeInfinity(Minimum), 0.0, Minimum * 360.0))
                slider.Slider.Maximum = CDec(If(Double.IsPositiveInfinity(Maximum), 360.0, Maximum * 360.0))

                ' Five snap points split the range into quarters; with 0..360 they are 0, 90, 180,
                ' 270 and 360.
                slider.Slider.SetSnapRanges(Enumerable.Range(0, 5).Select(Function(x) New SliderSnapRange(CDec(CDbl(slider.Slider.Minimum) + x * (CDbl(slider.Slider.Maximum - slider.Slider.Minimum) / 4.0)))))

                If UseDegrees Then
                    slider.NickName = "Degrees"
                Else
                    slider.NickName = "Radians"
                    ' In radians mode the slider still shows degrees and its expression converts
                    ' the output, so 180 leaves the slider as π.
                    slider.Expression = "x / 180 * Pi"
                End If

                If Me.HasNamedValues Then
                    ' Named values replace the quarter snaps and are scaled from turns to degrees,
                    ' so 0.25 snaps at 90.
                    slider.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(CDec((x.Value * 360.0)))))
                End If
            Else
                slider.SetSliderValue(CDec(0.5))
                If Me.HasNamedValues Then
                    slider.Slider.SetSnapRanges(m_namedValues.Select(Function(x) New SliderSnapRange(CDec(x.Value))))
                End If
            End If

            ' A single existing volatile number overrides the slider's starting value.
            Dim value As Double? = VolatileData.AllData(True).OfType(Of GH_Number).FirstOrDefault()?.Value
            If VolatileDataCount = 1 AndAlso value.HasValue Then
                slider.SetSliderValue(CDec(value))
            End If
        End Sub
        Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
            MyBase.Menu_AppendConnectSources(menu)
            ' The first proxy is always offered; it carries the same Guid that
            ' Menu_AppendConnectSource tests when it builds a slider.
            Dim proxy = Instances.ComponentServer.EmitObjectProxy(New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}"))
            With GH_DocumentObject.Menu_AppendItem(menu, proxy.Desc.Name, AddressOf Menu_AppendConnectSource, proxy.Icon)
                .Tag = proxy
            End With

            ' The second proxy is offered only with named values, so PopulateValueList never runs
            ' against an empty list.
            If Me.HasNamedValues Then
                Dim proxy_vl = Instances.ComponentServer.EmitObjectProxy(New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}"))
                With GH_DocumentObject.Menu_AppendItem(menu, proxy_vl.Desc.Name, AddressOf Menu_AppendConnectSource, proxy_vl.Icon)
                    .Tag = proxy_vl
                End With
            End If

        End Sub
        Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)
            Dim proxy As IGH_ObjectProxy = TryCast(TryCast(sender, ToolStripMenuItem)?.Tag, IGH_ObjectProxy)
            If proxy IsNot Nothing Then
                Dim obj As IGH_DocumentObject = Nothing
                ' The Guid selects which object to build; any other proxy leaves obj as Nothing
                ' and nothing is connected.
                If (proxy.Guid = New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}")) Then
                    ' The nickname starts empty, so after connecting the value list keeps an empty
                    ' nickname.
                    Dim valueList As New GH_ValueList With {.NickName = String.Empty}
                    valueList.ListItems.Clear()
                    PopulateValueList(valueList)
                    obj = valueList
                ElseIf proxy.Guid = New Guid("{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}") Then
                    ' The slider takes this parameter's name as its nickname; for angle parameters
                    ' PopulateNumberSlider then replaces it with "Degrees" or "Radians".
                    Dim slider As New GH_NumberSlider With {.NickName = Name}

                    PopulateNumberSlider(slider)
                    obj = slider
                End If

                If obj IsNot Nothing Then
                    ' The nickname is saved before connecting and set again afterwards, so the new
                    ' object keeps the name chosen here.
                    Dim nick As String = obj.NickName
                    If ConnectNewObject(obj) Then
                        obj.NickName = nick
                        obj.ExpireSolution(True)
                    End If
                End If
            End If
        End Sub
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
            End Get
        End Property

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' The degree flag is written only for angle parameters. Read relies on this and treats
            ' the key's presence as AngleParameter.
            If AngleParameter Then writer.SetBoolean("UseDegrees", UseDegrees)

            ' Infinite bounds and a Validate of None are the defaults and are left out of the
            ' file.
            If Not Double.IsNegativeInfinity(Minimum) Then writer.SetDouble("Minimum", Minimum)
            If Not Double.IsPositiveInfinity(Maximum) Then writer.SetDouble("Maximum", Maximum)

            If Validate <> Validator.None Then writer.SetInt32("Validate", CInt(Validate))

            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            m_useDegrees = False
            ' AngleParameter is true exactly when the key exists, and UseDegrees stays False if it
            ' doesn't.
            m_angleParameter = reader.TryGetBoolean("UseDegrees", m_useDegrees)

            ' A missing bound falls back to the matching infinity, so older files load with no
            ' range check.
            If Not reader.TryGetDouble("Minimum", Minimum) Then Minimum = Double.NegativeInfinity
            If Not reader.TryGetDouble("Maximum", Maximum) Then Maximum = Double.PositiveInfinity

            Dim validate_int = 0
            reader.TryGetInt32("Validate", validate_int)
            ' Unknown or missing validator numbers fall back to None instead of becoming an
            ' undefined enum value.
            Validate = If([Enum].IsDefined(GetType(Validator), validate_int), CType(validate_int, Validator), Validator.None)
            Return MyBase.Read(reader)
        End Function
    End Class

End Namespace
