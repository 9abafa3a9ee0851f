' Defines the floating-point number parameter. It turns incoming Double and Integer values into
' GH_Number. After volatile data is collected, it can check each value against Minimum and
' Maximum, then keep, cull, clamp, wrap or mirror out-of-range entries and report NaN or range
' problems as runtime messages. For angle parameters, the bounds and named values are held as
' fractions of a full turn and are scaled to degrees or radians according to UseDegrees. Named
' values feed the context menu, the extended description, and any value list or number slider
' connected as a source. Write and Read persist the angle unit, the bounds and the validation
' mode, leaving out default values.
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Reflection
Imports System.Linq.Expressions
Imports Rhino
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports My.Resources

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Double precision floating point collecction Grasshopper tree param.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  Partial Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)
    Implements IGH_InstanceExtendedDescription, IGH_AutocompleteAwareParam

    ''' <summary>
    ''' Initializes a new instance of the Param_Number class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
    End Sub

    ''' <summary>
    ''' Supplies a blank GH_Number whenever the base class needs a fresh instance of the data type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number()
    End Function

    ''' <summary>
    ''' Fast path for boxed Double and Integer values, both widened to Double; any other type,
    ''' including Single or Long, yields Nothing here.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      If TypeOf data Is Double Then
        Return New GH_Number(CDbl(data))
      ElseIf TypeOf data Is Integer Then
        Return New GH_Number(CDbl(data))
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Both prompts always return cancel, so values never come from interactive picking; they come
    ''' from the text menu items and the named values instead.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "Expression Support"

    ''' <summary>
    ''' A null item becomes an empty variant, so expression evaluation still gets an entry in its
    ''' place.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
      If T Is Nothing Then Return New GH_Variant()
      Return New GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Only int and double variants map back to numbers; any other result type yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Number
      Select Case var.Type
        Case GH_VariantType.int
          Return New GH_Number(var._Int)
        Case GH_VariantType.double
          Return New GH_Number(var._Double)
        Case Else
          Return Nothing
      End Select
    End Function

#End Region

    ''' <summary>
    ''' The base call must come first so that validation sees the freshly collected values in
    ''' m_data.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()

      ' A mode of zero means no validation, so neither the values nor the messages are touched.
      If Me.Validate = 0 Then Return

      ' For angle parameters, Minimum and Maximum are stored in turns. With Minimum 0 and Maximum
      ' 0.5, the bounds become [0, 180] in degrees or [0, π] in radians. Infinite bounds stay
      ' infinite under this scaling.
      Dim bounds = (Me.Minimum, Me.Maximum)
      If (Me.AngleParameter) Then
        If (Me.UseDegrees) Then
          bounds.Item1 = bounds.Item1 * 360
          bounds.Item2 = bounds.Item2 * 360
        Else
          bounds.Item1 = bounds.Item1 * (2 * Math.PI)
          bounds.Item2 = bounds.Item2 * (2 * Math.PI)
        End If
      End If

      Dim invalid_nan As Boolean = False
      Dim invalid_range As Boolean = False

      For Each list As List(Of GH_Number) In m_data.Branches
        For i As Integer = 0 To list.Count - 1
          Dim number = list(i)
          ' Null entries, including ones culled earlier, are skipped rather than counted as
          ' invalid.
          If (number Is Nothing) Then Continue For

          ' NaN fails both comparisons, so it never enters this branch and is handled by the NaN
          ' test below.
          If (number.Value < bounds.Item1) OrElse (number.Value > bounds.Item2) Then
            invalid_range = True

            ' Continue For resumes the inner index loop. None, Warning and Error keep the value
            ' and only raise the flag. Cull sets the slot to Nothing instead of removing it, so
            ' branch lengths and indices stay aligned downstream.
            Select Case Me.Validate
              Case Param_Number.Validator.None, Param_Number.Validator.Warning, Param_Number.Validator.Error
                Continue For
              Case Param_Number.Validator.Cull
                list(i) = Nothing
                Continue For
              Case Param_Number.Validator.Clamp
                ' With bounds [0, 10], a value of 13 becomes 10 under Clamp, 3 under Wrap and 7
                ' under Mirror.
                list(i) = New GH_Number(Param_Number.Clamp(number.Value, bounds.Item1, bounds.Item2))
                Continue For
              Case Param_Number.Validator.Wrap
                list(i) = New GH_Number(Param_Number.Wrap(number.Value, bounds.Item1, bounds.Item2))
                Continue For
              Case Param_Number.Validator.Mirror
                list(i) = New GH_Number(Param_Number.Mirror(number.Value, bounds.Item1, bounds.Item2))
                Continue For
            End Select
          End If

          ' Every NaN reaches this test because it fails both range comparisons. It is culled only
          ' in Cull mode; otherwise it is kept and only raises the flag.
          If (Double.IsNaN(number.Value)) Then
            invalid_nan = True
            If (Me.Validate = Param_Number.Validator.Cull) Then list(i) = Nothing : Continue For

          End If
        Next
      Next

      ' Severity follows the mode: Warning and Clamp give warnings, Error and Cull give errors,
      ' and any other mode, such as Wrap or Mirror, stays at Remark. Only one message of each kind
      ' is added, however many entries failed.
      Dim level As GH_RuntimeMessageLevel = GH_RuntimeMessageLevel.Remark

      Select Case Validate
        Case Param_Number.Validator.Warning
          level = GH_RuntimeMessageLevel.Warning
        Case Param_Number.Validator.Error, Param_Number.Validator.Cull
          level = GH_RuntimeMessageLevel.Error
        Case Param_Number.Validator.Clamp
          level = GH_RuntimeMessageLevel.Warning
      End Select

      If (invalid_nan) Then
        AddRuntimeMessage(level, String.Format("{0} value is invalid.", Me.Name))
      End If
      If (invalid_range) Then
        ' The message shows the unscaled Minimum and Maximum; for angle parameters,
        ' FormatRangeLimit renders them as turns in the current unit.
        AddRuntimeMessage(level, String.Format("{0} is out of range. Valid range is [{1} .. {2}]", Me.Name, FormatRangeLimit(Minimum), FormatRangeLimit(Maximum)))
      End If
    End Sub

    ''' <summary>
    ''' Validation mode applied to collected values.
    ''' </summary>
    Friend Property Validate() As Param_Number.Validator

    ''' <summary>
    ''' NaN passes through unchanged, infinities snap to the nearest bound, and finite values are
    ''' limited to [lower, upper].
    ''' </summary>
    Private Shared Function Clamp(ByVal value As Double, ByVal lower As Double, ByVal upper As Double) As Double

      If Double.IsNaN(value) Then
        Return value
      ElseIf Double.IsNegativeInfinity(value) Then
        Return lower
      ElseIf Double.IsPositiveInfinity(value) Then
        Return upper
      ElseIf value < lower Then
        Return lower
      ElseIf value > upper Then
        Return upper
      Else
        Return value
      End If
    End Function
    ''' <summary>
    ''' When both bounds are finite, values wrap periodically. For [0, 10], 23 gives 23 Mod 10 = 3,
    ''' and -3 gives -3, which is shifted by the width to 7. With only one finite bound, a value
    ''' beyond it is instead reflected once across that bound.
    ''' </summary>
    Private Shared Function Wrap(ByVal value As Double, ByVal lower As Double, ByVal upper As Double) As Double

      If Double.IsNaN(value) Then
        Return value
      ElseIf Double.IsNegativeInfinity(value) Then
        Return lower
      ElseIf Double.IsPositiveInfinity(value) Then
        Return upper
      End If

      Dim lower_infinite = Double.IsInfinity(lower)
      Dim upper_infinite = Double.IsInfinity(upper)

      ' With both bounds infinite, every finite value is already in range.
      If lower_infinite AndAlso upper_infinite Then
        Return value
      ElseIf upper_infinite AndAlso Not lower_infinite Then
        ' With a lower bound of 0, a value of -4 is reflected to 4.
        If value < lower Then
          Return lower + (lower - value)
        Else
          Return value
        End If
      ElseIf lower_infinite AndAlso Not upper_infinite Then
        If value > upper Then
          Return upper - (value - upper)
        Else
          Return value
        End If
      Else
        Dim width = upper - lower
        ' A zero-width range collapses every value to the single bound, and returning here avoids
        ' a Mod by zero.
        If width = 0 Then
          Return lower
        End If

        ' VB Mod keeps the sign of the dividend, so values below lower come out negative and need
        ' the correction that follows.
        Dim wrapped = (value - lower) Mod width

        If wrapped < 0 Then
          wrapped += width
        End If

        Return wrapped + lower
      End If
    End Function
    ''' <summary>
    ''' Folds values back and forth between the bounds like a triangle wave; NaN, infinities and
    ''' half-open ranges are handled the same way as in Wrap.
    ''' </summary>
    Private Shared Function Mirror(ByVal value As Double, ByVal lower As Double, ByVal upper As Double) As Double

      If Double.IsNaN(value) Then
        Return value
      ElseIf Double.IsNegativeInfinity(value) Then
        Return lower
      ElseIf Double.IsPositiveInfinity(value) Then
        Return upper
      End If

      Dim lower_infinite = Double.IsInfinity(lower)
      Dim upper_infinite = Double.IsInfinity(upper)

      If lower_infinite AndAlso upper_infinite Then
        Return value
      ElseIf upper_infinite AndAlso Not lower_infinite Then
        If value < lower Then
          Return lower + (lower - value)
        Else
          Return value
        End If
      ElseIf lower_infinite AndAlso Not upper_infinite Then
        If value > upper Then
          Return upper - (value - upper)
        Else
          Return value
        End If
      Else
        Dim width = upper - lower
        If width = 0 Then
          Return lower
        End If

        ' Works in units of the range width. For [0, 10], 13 gives 1.3, which lies in the second
        ' half of the period of 2 and folds to 2 - 1.3 = 0.7, i.e. 7. A value of -3 gives -0.3,
        ' which is shifted to 1.7 and folded to 0.3, i.e. 3.
        Dim mirrored = (value - lower) / width
        mirrored = mirrored Mod 2
        If mirrored < 0 Then mirrored += 2
        If mirrored > 1 Then mirrored = 2 - mirrored

        Return lower + mirrored * width
      End If
    End Function

    ''' <summary>
    ''' The defaults leave the range open. For angle parameters these values are in turns and are
    ''' scaled in OnVolatileDataCollected and PopulateNumberSlider.
    ''' </summary>
    Friend Property Minimum() As Double = Double.NegativeInfinity
    Friend Property Maximum() As Double = Double.PositiveInfinity

    Private m_angleParameter As Boolean = False
    ''' <summary>
    ''' Setting this changes no stored data; it switches how bounds are scaled, how labels are
    ''' formatted, and whether the Degrees menu item appears.
    ''' </summary>
    Public Property AngleParameter() As Boolean
      Get
        Return m_angleParameter
      End Get
      Set
        m_angleParameter = Value
      End Set
    End Property

    Private m_useDegrees As Boolean = False
    ''' <summary>
    ''' Only the flag and the description text change here; Menu_DegreesClicked converts the stored
    ''' values separately. The early return skips the text rewrite when the unit is unchanged.
    ''' </summary>
    Public Property UseDegrees() As Boolean
      Get
        Return m_useDegrees
      End Get
      Set
        If (m_useDegrees = Value) Then Return
        m_useDegrees = Value

        If (Value = True) Then
          ' Both casings are replaced so that capitalised words in the description follow the unit
          ' too.
          Me.Description = Me.Description.Replace("radians", "degrees")
          Me.Description = Me.Description.Replace("Radians", "Degrees")
        Else
          Me.Description = Me.Description.Replace("degrees", "radians")
          Me.Description = Me.Description.Replace("Degrees", "Radians")
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        ' The degrees tag is added only when the parameter is an angle and the unit is degrees.
        Dim list = MyBase.StateTags
        If (Me.AngleParameter = True AndAlso Me.UseDegrees = True) Then
          Dim degrees_tag = New GH_StateTag_Degrees()
          list.Add(degrees_tag)
        End If
        Return list
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property

    ''' <summary>
    ''' No diagram is supplied for the extended description.
    ''' </summary>
    Private ReadOnly Property Diagram As Bitmap Implements IGH_InstanceExtendedDescription.Diagram
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Adds a range line only when at least one bound is finite, then one bullet per named value,
    ''' separated from the range line by a blank line.
    ''' </summary>
    Private ReadOnly Property ExtendedDescription As String Implements IGH_InstanceExtendedDescription.ExtendedDescription
      Get
        Dim part_1 = String.Empty
        Dim part_2 = String.Empty

        If (Not Double.IsInfinity(Me.Minimum)) OrElse (Not Double.IsInfinity(Me.Maximum)) Then
          part_1 = String.Format("Range: [{0} .. {1}]", FormatRangeLimit(Me.Minimum), FormatRangeLimit(Me.Maximum))
        End If
        If (Me.HasNamedValues = True) Then
          Dim sb As New StringBuilder()
          If (String.IsNullOrEmpty(part_1) = False) Then
            sb.AppendLine()
            sb.AppendLine()
          End If

          For Each nv As Param_Number.NamedValue In Me.m_namedValues
            Dim nv_formatted = String.Empty

            If (Me.AngleParameter = True) Then
              nv_formatted = GH_Format.FormatTurns(nv.Value, Me.UseDegrees, False)
            Else
              nv_formatted = GH_Format.FormatDouble(nv.Value)
            End If

            Dim description_length = If(nv.Description?.Length, -1)
            ' A Nothing description skips the entry entirely. The public AddNamedValue stores
            ' Nothing, so its entries are left out here. The Friend overload stores an empty
            ' string, which gives a bullet with the label only.
            If (description_length = -1) Then Continue For
            If (description_length = 0) Then
              sb.AppendLine(String.Format("• {0}", nv.ToKeyValuePair(Me.AngleParameter, Me.UseDegrees).Key))
            Else
              sb.AppendLine(String.Format("• {0} - {1}", nv.ToKeyValuePair(Me.AngleParameter, Me.UseDegrees).Key, nv.Description))
            End If
          Next

          part_2 = sb.ToString()
        End If

        Return part_1 & part_2
      End Get
    End Property

    ''' <summary>
    ''' Infinite bounds print as infinity symbols; finite angle bounds are held in turns and are
    ''' formatted in degrees or radians.
    ''' </summary>
    Private Function FormatRangeLimit(ByVal value As Double) As String
      If (Double.IsNegativeInfinity(value) = True) Then
        Return "-∞"
      ElseIf (Double.IsPositiveInfinity(value) = True) Then
        Return "∞"
      ElseIf (Me.AngleParameter = True) Then
        Return GH_Format.FormatTurns(value, Me.UseDegrees, False)
      Else
        Return GH_Format.FormatDouble(value)
      End If
    End Function

    ''' <summary>
    ''' Without named values the standard menu is used. With them, the menu is built item by item so
    ''' the named values appear as checkable choices between the data-structure items and the
    ''' value-entry items.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      If (Me.HasNamedValues = False) Then
        MyBase.AppendAdditionalMenuItems(menu)
      Else
        'We want a very strict menu definition here.

        Menu_AppendWireDisplay(menu)
        Menu_AppendConnectWires(menu)
        Menu_AppendDisconnectWires(menu)
        Menu_AppendReverseParameter(menu)
        Menu_AppendFlattenParameter(menu)
        Menu_AppendGraftParameter(menu)
        Menu_AppendSimplifyParameter(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)

        ' Named-value choices are offered only when nothing is wired in and the parameter is an
        ' input or floating one, because clicking them sets persistent data.
        If (Me.SourceCount = 0) Then
          If (Me.Kind = GH_ParamKind.input OrElse Me.Kind = GH_ParamKind.floating) Then
            ' NaN never equals anything, so with zero or several persistent values no choice shows
            ' as checked.
            Dim persistent_value = Double.NaN
            If (Me.SourceCount = 0 AndAlso Me.PersistentDataCount = 1) Then
              Dim first_item = Me.PersistentData.FirstItem(True)
              If (first_item IsNot Nothing) Then persistent_value = first_item.Value
            End If

            For Each nv As Param_Number.NamedValue In Me.m_namedValues
              Dim ckvp = nv.ToKeyValuePair(Me.AngleParameter, Me.UseDegrees)

              ' The check mark compares the named value's numeric form (already in degrees or
              ' radians for angles) with the single persistent value. The tag carries the pair on
              ' to Menu_NamedValueClicked.
              Dim item = GH_DocumentObject.Menu_AppendItem(menu, nv.Name, AddressOf Me.Menu_NamedValueClicked, (Me.SourceCount = 0), (ckvp.Value.Item2 = persistent_value))
              item.Tag = ckvp
              item.ToolTipText = If(nv.Description, ckvp.Key)
            Next
          End If
        End If

        Dim sv_custom = Menu_CustomSingleValueItem()
        If (sv_custom Is Nothing) Then
          Menu_AppendPromptOne(menu)
        Else
          ' Comparison binds before And, so the item stays enabled only if it was already enabled
          ' and no sources are connected.
          sv_custom.Enabled = sv_custom.Enabled And Me.SourceCount = 0
          menu.Items.Add(sv_custom)
        End If

        Dim mv_custom = Menu_CustomMultiValueItem()
        If (mv_custom Is Nothing) Then
          Menu_AppendPromptMore(menu)
        Else
          mv_custom.Enabled = mv_custom.Enabled And Me.SourceCount = 0
          menu.Items.Add(mv_custom)
        End If

        GH_DocumentObject.Menu_AppendSeparator(menu)

        Menu_AppendDestroyPersistent(menu)
        Menu_AppendInternaliseData(menu)
        Menu_AppendExtractParameter(menu)

        Menu_AppendExpression(menu)
      End If

      ' The Degrees toggle is appended last and then repositioned relative to the items named in
      ' the array.
      If (Me.AngleParameter) Then
        GH_DocumentObject.Menu_MoveItem(
          GH_DocumentObject.Menu_AppendItem(menu, "Degrees", AddressOf Me.Menu_DegreesClicked, Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees),
          {"Simplify", "Graft", "Flatten", "Reverse"}
        )
      End If
    End Sub
    ''' <summary>
    ''' Ignores clicks from anything other than a menu item tagged with a pair from ToKeyValuePair.
    ''' It records an undo event first so the change can be reverted, then replaces all persistent
    ''' data with that single numeric value.
    ''' </summary>
    Private Sub Menu_NamedValueClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim item = TryCast(sender, ToolStripMenuItem)
      If (item Is Nothing) Then Return
      If (item.Tag Is Nothing) Then Return
      If (TypeOf item.Tag IsNot KeyValuePair(Of String, (String, Double))) Then Return
      Dim value = DirectCast(item.Tag, KeyValuePair(Of String, (String, Double)))
      Me.RecordUndoEvent("Set: " & value.Key)
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Number(value.Value.Item2))
      Me.ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Toggles the unit and converts the stored numbers to match, so the same angle is kept rather
    ''' than reinterpreted. For example, 90 becomes about 1.5708 when switching to radians.
    ''' </summary>
    Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim conversion_to_degrees = Not Me.UseDegrees

      If (conversion_to_degrees = True) Then
        Me.RecordUndoEvent("Use Degrees")
      Else
        Me.RecordUndoEvent("Use Radians")
      End If

      Me.UseDegrees = conversion_to_degrees

      ' Persistent items are changed in place; null entries are skipped.
      For Each item As GH_Number In Me.PersistentData
        If (item Is Nothing) Then Continue For
        If (conversion_to_degrees = True) Then
          item.Value = RhinoMath.ToDegrees(item.Value)
        Else
          item.Value = RhinoMath.ToRadians(item.Value)
        End If
      Next

      ' For output parameters, the collected values are converted in place and only the layout,
      ' downstream objects and a new document solution are triggered, so the owning component is
      ' not recomputed. Other kinds expire their own solution so their values are collected again.
      If (Me.Kind = GH_ParamKind.output) Then
        For Each list In Me.m_data.Branches
          If (list Is Nothing) Then Continue For
          For i As Integer = 0 To list.Count - 1
            Dim item = list(i)
            If (item Is Nothing) Then Continue For
            If (conversion_to_degrees = True) Then
              item.Value = RhinoMath.ToDegrees(item.Value)
            Else
              item.Value = RhinoMath.ToRadians(item.Value)
            End If
          Next
        Next

        Me.Attributes?.GetTopLevel.ExpireLayout()
        Me.ExpireDownStreamObjects()
        Me.OnPingDocument()?.NewSolution(False)

      Else
        Me.ExpireSolution(True)
        'We do not want to expire the top level attributes and all down stream objects because the solution will handle it automatically.
      End If
    End Sub

    ''' <summary>
    ''' Pre-fills the text box only when exactly one persistent value exists; otherwise it starts
    ''' empty.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim current_value = ""
      If (Me.PersistentDataCount = 1) Then
        Dim value = Me.PersistentData.FirstItem(False)
        If (value IsNot Nothing) Then
          current_value = value.ToString()
        End If
      End If

      Dim item = New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName()))
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, current_value, AddressOf Me.Menu_SingleDoubleValueKeyDown, AddressOf Me.Menu_SingleDoubleValueTextChanged, True, 200, True)
      Return item
    End Function

    ''' <summary>
    ''' Colours the text red while it does not parse as a number; empty text counts as valid.
    ''' </summary>
    Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      If (text.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim dbl_value = 0.0
        If (GH_Convert.ToDouble(text, dbl_value, GH_Conversion.Secondary)) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub
    ''' <summary>
    ''' On Enter, the text is first rewritten with GH_ExpressionSyntaxWriter, then the persistent
    ''' data is replaced with the parsed value. Text that fails to parse leaves the parameter with
    ''' no persistent data. Holding Shift alone or Control alone with Enter also closes the menu.
    ''' Escape only closes it.
    ''' </summary>
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim txt = sender.Text
          txt = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(txt)
          sender.Text = txt
          e.Handled = True

          Me.PersistentData.Clear()
          Dim dbl_value = 0.0
          If (GH_Convert.ToDouble(txt, dbl_value, GH_Conversion.Secondary)) Then
            Me.PersistentData.Append(New GH_Number(dbl_value))
          End If

          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)

          If (Control.ModifierKeys = Keys.Shift Or Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    ''' <summary>
    ''' The multi-value item is always the multiline text editor.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Me.Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Builds this parameter's help page from a title, a description and three remarks.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html = New GH_HtmlFormatter(Me) With {
          .Title = "Double parameter",
          .Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
          .ContactURI = "https://forum.example/"
        }

      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Environment.NewLine & "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#Region "Named Value Manipulation & Selection"
    ''' <summary>
    ''' Stays Nothing until the first AddNamedValue call and becomes Nothing again after
    ''' ClearNamedValues; HasNamedValues treats Nothing and an empty list alike.
    ''' </summary>
    Private m_namedValues As List(Of Param_Number.NamedValue)
    ''' <summary>
    ''' An empty or null name replaces any entry with the same value; otherwise any entry with the
    ''' same name, ignoring case, is replaced. The new entry always goes to the end, so re-adding a
    ''' name moves it last. This overload stores a Nothing description.
    ''' </summary>
    Public Sub AddNamedValue(ByVal name As String, ByVal value As Double)
      If (Me.m_namedValues Is Nothing) Then
        Me.m_namedValues = New List(Of Param_Number.NamedValue)()
      End If

      If (String.IsNullOrEmpty(name) = True) Then
        For i = Me.m_namedValues.Count - 1 To 0 Step -1
          If (value.Equals(Me.m_namedValues.Item(i).Value) = True) Then Me.m_namedValues.RemoveAt(i)
        Next
      Else
        For i = Me.m_namedValues.Count - 1 To 0 Step -1
          If (name.Equals(Me.m_namedValues.Item(i).Name, StringComparison.OrdinalIgnoreCase) = True) Then Me.m_namedValues.RemoveAt(i)
        Next
      End If

      Me.m_namedValues.Add(New Param_Number.NamedValue(value, name))
    End Sub
    ''' <summary>
    ''' Uses the same replacement rule as the public overload, but stores a missing description as
    ''' an empty string, which lets the entry appear in the extended description.
    ''' </summary>
    Friend Sub AddNamedValue(ByVal value As Double, ByVal name As String, Optional ByVal description As String = Nothing)
      If (Me.m_namedValues Is Nothing) Then
        Me.m_namedValues = New List(Of Param_Number.NamedValue)
      End If

      If (String.IsNullOrEmpty(name) = True) Then
        For i = Me.m_namedValues.Count - 1 To 0 Step -1
          If (value.Equals(Me.m_namedValues.Item(i).Value) = True) Then Me.m_namedValues.RemoveAt(i)
        Next
      Else
        For i = Me.m_namedValues.Count - 1 To 0 Step -1
          If (name.Equals(Me.m_namedValues.Item(i).Name, StringComparison.OrdinalIgnoreCase) = True) Then Me.m_namedValues.RemoveAt(i)
        Next
      End If

      Me.m_namedValues.Add(New Param_Number.NamedValue(value, name, If(description, String.Empty)))
    End Sub
    Public Sub ClearNamedValues()
      Me.m_namedValues = Nothing
    End Sub
    Public ReadOnly Property HasNamedValues() As Boolean
      Get
        If (Me.m_namedValues Is Nothing) Then Return False
        Return (Me.m_namedValues.Count > 0)
      End Get
    End Property

    ''' <summary>
    ''' When a source is wired in, value lists are filled only if named values exist, and any number
    ''' slider gets its range and starting value set up.
    ''' </summary>
    Private Sub SourceWireConnected(source As IGH_Param) Implements IGH_AutocompleteAwareParam.SourceWireConnected
      If (Me.HasNamedValues AndAlso TypeOf source Is GH_ValueList) Then
        Me.PopulateValueList(source)
      End If
      If (TypeOf source Is GH_NumberSlider) Then Me.PopulateNumberSlider(source)
    End Sub
    ''' <summary>
    ''' Rebuilds the list from the named values. Each item shows the label from ToKeyValuePair and
    ''' uses its expression text as the value. The item matching the single current value is
    ''' selected; if there is no single current value, the first item is selected.
    ''' </summary>
    Private Sub PopulateValueList(list As GH_ValueList)
      list.ListItems.Clear()
      Dim persistent_value As Double? = Nothing

      If (Me.VolatileDataCount = 1) Then
        Dim goo As GH_Number = Me.VolatileData.AllData(True).OfType(Of GH_Number).FirstOrDefault()
        If (goo IsNot Nothing) Then persistent_value = goo.Value
      End If

      For Each nv As Param_Number.NamedValue In Me.m_namedValues
        Dim kvp = nv.ToKeyValuePair(Me.AngleParameter, Me.UseDegrees)
        Dim vl_item = New GH_ValueListItem(kvp.Key, kvp.Value.Item1)

        If (persistent_value IsNot Nothing AndAlso persistent_value = kvp.Value.Item2) Then
          vl_item.Selected = True
        End If

        list.ListItems.Add(vl_item)
      Next

      If (persistent_value Is Nothing) AndAlso (list.ListItems.Count > 0) Then
        list.ListItems(0).Selected = True
      End If
    End Sub
    ''' <summary>
    ''' Starts with a float slider over the finite bounds, falling back to [0, 1] with a value of
    ''' 0.5. Angle parameters use degrees on the slider: Minimum 0 and Maximum 0.5 give a range of 0
    ''' to 180 with snaps at 0, 45, 90, 135 and 180. In radians mode, the slider's expression
    ''' converts its degree value to radians.
    ''' </summary>
    Private Sub PopulateNumberSlider(slider As GH_NumberSlider)
      slider.Slider.Type = GH_SliderAccuracy.Float
      slider.Slider.DecimalPlaces = 3
      slider.Slider.Minimum = If(Double.IsNegativeInfinity(Me.Minimum), 0, Me.Minimum)
      slider.Slider.Maximum = If(Double.IsPositiveInfinity(Me.Maximum), 1, Me.Maximum)

      If (Me.AngleParameter = True) Then
        slider.SetSliderValue(0D)
        slider.Slider.DecimalPlaces = 1
        slider.Slider.Minimum = If(Double.IsNegativeInfinity(Me.Minimum), 0, Me.Minimum * 360)
        slider.Slider.Maximum = If(Double.IsPositiveInfinity(Me.Maximum), 360, Me.Maximum * 360)
        slider.Slider.SetSnapRanges(Enumerable.Range(0, 5).Select(Function(x) New SliderSnapRange(CDec(CDbl(slider.Slider.Minimum) + x * (CDbl(slider.Slider.Maximum - slider.Slider.Minimum) / 4)))))
        If Me.UseDegrees = True Then
          slider.NickName = "Degrees"
        Else
          slider.NickName = "Radians"
          slider.Expression = "x / 180 * Pi"
        End If

        If (Me.HasNamedValues = True) Then
          ' Named values are held in turns, so they are scaled to degrees to match the slider's
          ' range.
          slider.Slider.SetSnapRanges(Me.m_namedValues.Select(Function(x) New SliderSnapRange(Convert.ToDecimal(x.Value * 360))))
        End If
      Else
        slider.SetSliderValue(0.5)
        If (Me.HasNamedValues = True) Then
          slider.Slider.SetSnapRanges(Me.m_namedValues.Select(Function(x) New SliderSnapRange(Convert.ToDecimal(x.Value))))
        End If
      End If

      ' A single existing value is copied to the slider. For angle parameters in radians mode it
      ' is first converted to degrees, because the slider works in degrees.
      If (VolatileDataCount = 1) Then
        Dim goo As GH_Number = Me.VolatileData.AllData(True).OfType(Of GH_Number).FirstOrDefault()
        If (goo IsNot Nothing) Then slider.SetSliderValue(If(Me.AngleParameter AndAlso Not Me.UseDegrees, RhinoMath.ToDegrees(goo.Value), goo.Value))
      End If
    End Sub

    ''' <summary>
    ''' Always adds a number slider entry, and adds a value list entry only when named values exist;
    ''' each item's tag holds the proxy used by Menu_AppendConnectSource.
    ''' </summary>
    Protected Friend Overrides Sub Menu_AppendConnectSources(menu As ToolStripDropDown)
      MyBase.Menu_AppendConnectSources(menu)

      Dim number_slider_tool = Instances.ComponentServer.EmitObjectProxy(New Guid("{57da07bd-ecab-415d-9d86-af36d7073abc}"))
      Menu_AppendItem(menu, number_slider_tool.Desc.Name, AddressOf Menu_AppendConnectSource, number_slider_tool.Icon).Tag = number_slider_tool

      If (HasNamedValues = True) Then
        Dim value_list_tool = Instances.ComponentServer.EmitObjectProxy(New Guid("00027467-0d24-4fa7-b178-8dc0ac5f42ec"))
        Menu_AppendItem(menu, value_list_tool.Desc.Name, AddressOf Menu_AppendConnectSource, value_list_tool.Icon).Tag = value_list_tool
      End If
    End Sub
    ''' <summary>
    ''' Creates and fills a value list or number slider according to the proxy's Guid and connects
    ''' it. It then restores the nickname the object had before connecting and expires the new
    ''' object so it computes its value.
    ''' </summary>
    Private Sub Menu_AppendConnectSource(sender As Object, e As EventArgs)
      Dim tool_proxy = TryCast((TryCast(sender, ToolStripMenuItem))?.Tag, IGH_ObjectProxy)

      If (tool_proxy IsNot Nothing) Then
        Dim proxy_instance As IGH_DocumentObject = Nothing

        If (tool_proxy.Guid = New Guid("00027467-0d24-4fa7-b178-8dc0ac5f42ec")) Then
          Dim item = New GH_ValueList() With {.NickName = String.Empty}
          PopulateValueList(item)
          proxy_instance = item
        ElseIf (tool_proxy.Guid = New Guid("{57da07bd-ecab-415d-9d86-af36d7073abc}")) Then
          Dim item = New GH_NumberSlider() With {.NickName = Me.Name}
          PopulateNumberSlider(item)
          proxy_instance = item
        End If

        If (proxy_instance IsNot Nothing) Then
          Dim name = proxy_instance.NickName
          Dim success = ConnectNewObject(proxy_instance)
          If (success = True) Then
            proxy_instance.NickName = name
            proxy_instance.ExpireSolution(True)
          End If
        End If
      End If
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{3e8ca6be-fda8-4aaf-b5c0-3c54c8bb7312}")
      End Get
    End Property

    ''' <summary>
    ''' Writes only non-default state: the unit only for angle parameters, the bounds only when
    ''' finite, and Validate only when nonzero. These match the defaults Read falls back to.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If (Me.AngleParameter) Then
        writer.SetBoolean("UseDegrees", Me.UseDegrees)
      End If
      If (Not Double.IsNegativeInfinity(Me.Minimum)) Then
        writer.SetDouble("Minimum", Me.Minimum)
      End If
      If (Not Double.IsPositiveInfinity(Me.Maximum)) Then
        writer.SetDouble("Maximum", Me.Maximum)
      End If

      If (CInt(Validate) <> 0) Then
        writer.SetInt32("Validate", CInt(Validate))
      End If

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.m_useDegrees = False
      ' AngleParameter is inferred from whether a UseDegrees entry exists, because Write stores
      ' that entry only for angle parameters.
      Me.m_angleParameter = reader.TryGetBoolean("UseDegrees", Me.m_useDegrees)

      If Not reader.TryGetDouble("Minimum", Me.Minimum) Then Me.Minimum = Double.NegativeInfinity
      If Not reader.TryGetDouble("Maximum", Me.Maximum) Then Me.Maximum = Double.PositiveInfinity

      Dim int_validate As Integer = 0
      Call reader.TryGetInt32("Validate", int_validate)
      ' A stored mode that is not a defined Validator value falls back to zero.
      Me.Validate = CType(If(System.Enum.IsDefined(GetType(Param_Number.Validator), int_validate), int_validate, 0), Param_Number.Validator)

      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Holds one named value; for angle parameters, Value is a fraction of a full turn.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(ByVal value As Double, ByVal name As String, Optional ByVal description As String = Nothing)
        Me.Value = value
        Me.Name = name
        Me.Description = description
      End Sub

      Public Property Value As Double
      Public Property Name As String
      Public Property Description As String
      ''' <summary>
      ''' Returns a pair whose key is the menu label and whose value holds the expression text and
      ''' the numeric value in the parameter's units. For angles, the turn fraction becomes a ratio.
      ''' With Value 0.25 in radians mode and GH_Convert.ToRatio returning 1 and 2, the label is
      ''' "1/2 π㎭", the text is "1/2*Pi" and the number is π/2.
      ''' </summary>
      Public Function ToKeyValuePair(ByVal angle As Boolean, ByVal degrees As Boolean) As KeyValuePair(Of String, (String, Double))
        Dim kvp = New KeyValuePair(Of String, (String, Double))(Me.Name, (Me.Value.ToString("R", CultureInfo.InvariantCulture), Me.Value))
        If (angle = True) Then
          Dim deviation As Double = Double.NaN
          If (degrees = True) Then
            'Try recalculating value to degrees.
            Dim fraction = GH_Convert.ToRatio(Me.Value * 360, deviation, 3600UL)
            ' A zero numerator or a denominator of 1 prints a whole number without a fraction bar.
            If (fraction.Item1 = 0.0 OrElse fraction.Item2 = 1.0) Then
              kvp = New KeyValuePair(Of String, (String, Double))(String.Format("{0}°", fraction.Item1), (String.Format("{0}", fraction.Item1), Me.Value * 360))
            Else
              kvp = New KeyValuePair(Of String, (String, Double))(String.Format("{0}/{1}°", fraction.Item1, fraction.Item2), (String.Format("{0}/{1}", fraction.Item1, fraction.Item2), Me.Value * 360))
            End If

          Else
            'Try recalculating value to radians.
            Dim fraction = GH_Convert.ToRatio(Me.Value * 2, deviation, 3600UL)
            If (fraction.Item1 = 0.0 OrElse fraction.Item2 = 1.0) Then
              kvp = New KeyValuePair(Of String, (String, Double))(String.Format("{0} π㎭", fraction.Item1), (String.Format("{0}*Pi", fraction.Item1), Me.Value * (2 * Math.PI)))
            Else
              kvp = New KeyValuePair(Of String, (String, Double))(String.Format("{0}/{1} π㎭", fraction.Item1, fraction.Item2), (String.Format("{0}/{1}*Pi", fraction.Item1, fraction.Item2), Me.Value * (2 * Math.PI)))
            End If

          End If

        Else
          kvp = New KeyValuePair(Of String, (String, Double))(String.Format("{0}", Me.Value), (Me.Value.ToString("R", CultureInfo.InvariantCulture), Me.Value))

        End If

        ' A non-empty name is placed before the formatted value, as in "Right (90°)"; the value
        ' part stays unchanged.
        If (String.IsNullOrEmpty(Me.Name) = True) Then
          Return kvp
        Else
          Return New KeyValuePair(Of String, (String, Double))(String.Format("{0} ({1})", Me.Name, kvp.Key), kvp.Value)
        End If
      End Function
    End Structure

  End Class
End Namespace
