' Defines a Grasshopper parameter that holds double-precision numbers and adds two optional
' behaviours on top of its expression-capable base: a list of named preset values and an angle
' mode. Incoming data is cast from boxed Double or Integer, and variants are converted both ways
' for the expression machinery. When presets exist, the context menu is rebuilt to list them as
' checkable items, and clicking one replaces the persistent data. In angle mode, presets are held
' in radians while persistent values follow the UseDegrees flag, so menu code converts between the
' two. The Degrees toggle converts stored values in place, and Write and Read keep the flag in the
' file.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Expressions


Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Represents a numeric parameter that refers to double precision floating point values.
    ''' </summary>
    Public Class Param_Number
        Inherits GH_ExpressionParam(Of GH_Number)

        ''' <summary>
        ''' Instantiate a new double parameter.  
        ''' </summary>
        Public Sub New()
            MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
        End Sub

        ''' <summary>
        ''' Provides an instance of the item that this parameter collects.
        ''' </summary>
        Protected Overrides Function InstantiateT() As GH_Number
            Return New GH_Number()
        End Function

        ''' <summary>
        ''' Num parameters can import and convert Doubles and Integers.
        ''' </summary>
        ''' <returns>The converted number, or Nothing if the data could not be converted.</returns>
        Protected Overrides Function PreferredCast(data As Object) As GH_Number
            ' Only a boxed Double or Integer is recognised here; any other boxed type, including
            ' Single or Long, falls through to Nothing.
            If TypeOf (data) Is Double Then
                Return New GH_Number(DirectCast(data, Double))
            End If
            If TypeOf (data) Is Integer Then
                Dim _int As Integer = DirectCast(data, Integer)
                ' Widening to Double is exact for every Integer, since each 32-bit value fits in a
                ' Double's mantissa; for example, 3 becomes 3.0.
                Dim _dbl As Double = _int
                Return New GH_Number(_dbl)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Num parameters cannot prompt their own data.
        ''' </summary>
        ''' <returns>This function always returns GH_GetterResult.cancel.</returns>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Num parameters cannot prompt their own data.
        ''' </summary>
        ''' <returns>This function always returns GH_GetterResult.cancel.</returns>
        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
            ' A missing item maps to an empty variant rather than a number.
            If (T Is Nothing) Then Return New GH_Variant()
            Return New GH_Variant(T.Value)
        End Function

        Protected Overrides Function ConvertVar2T([var] As GH_Variant) As GH_Number
            ' Only Int and Double variants come back as numbers, so an expression result of any
            ' other variant type yields Nothing.
            Select Case [var].Type
                Case GH_VariantType.Int
                    Return New GH_Number([var]._Int)
                Case GH_VariantType.Double
                    Return New GH_Number([var]._Double)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' If true, this number parameter refers to an angle instead of a number.
        ''' Angle parameters serialize and read in the [0;2PI) interval.
        ''' </summary>
        Public Property AngleParameter() As Boolean
            Get
                Return m_angleParameter
            End Get
            Set(ByVal value As Boolean)
                m_angleParameter = value
            End Set
        End Property
        Private m_angleParameter As Boolean = False

        ''' <summary>
        ''' If this is an angle parameter, and if UseDegrees is true, then Degrees should be
        ''' used in favour of Radians during user input.
        ''' </summary>
        Public Property UseDegrees() As Boolean
            Get
                Return m_useDegrees
            End Get
            Set(ByVal value As Boolean)
                ' Returning early on an unchanged value keeps the Description replacements from
                ' running when nothing switches.
                If m_useDegrees = value Then Return
                m_useDegrees = value

                ' String.Replace is case-sensitive, so each direction needs two calls, and only
                ' the all-lowercase and capitalised spellings are swapped.
                If value Then
                    Description = Description.Replace("radians", "degrees")
                    Description = Description.Replace("Radians", "Degrees")
                Else
                    Description = Description.Replace("degrees", "radians")
                    Description = Description.Replace("Degrees", "Radians")
                End If
            End Set
        End Property
        Private m_useDegrees As Boolean = False

        Public Overrides ReadOnly Property StateTags() As GH_StateTagList
            Get
                Dim tags = MyBase.StateTags

                ' The degrees tag is shown only when both flags are set, because UseDegrees alone
                ' has no effect on a plain number parameter.
                If AngleParameter AndAlso UseDegrees Then
                    Dim tag As IGH_StateTag = New GH_StateTag_Degrees()
                    tags.Add(tag)
                End If

                Return tags
            End Get
        End Property

        ''' <summary>
        ''' Anything shown in the UI unless explicitly stated otherwise should return Primary or Hidden.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        ''' <summary>
        ''' Provides an Icon for every component that will be visible in the User Interface.
        ''' Icons need to be 24x24 pixels.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Number_24x24
            End Get
        End Property

        Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
            ' Without presets the base menu is used unchanged; with presets, the menu is rebuilt
            ' item by item so the presets sit between two separators.
            If Not HasNamedValues Then
                MyBase.AppendAdditionalMenuItems(menu)
            Else
                Menu_AppendWireDisplay(menu)
                Menu_AppendDisconnectWires(menu)
                Menu_AppendReverseParameter(menu)
                Menu_AppendFlattenParameter(menu)
                Menu_AppendGraftParameter(menu)
                Menu_AppendSimplifyParameter(menu)
                Menu_AppendSeparator(menu)

                ' Presets are offered only on parameters that can hold their own persistent data.
                If Kind = GH_ParamKind.input OrElse Kind = GH_ParamKind.floating Then

                    ' NaN is the sentinel for "no current value", because NaN compares unequal to
                    ' everything, so no preset is checked. A real value is read only when nothing
                    ' is wired in and exactly one persistent value exists.
                    Dim desiredValue As Double = Double.NaN
                    If (SourceCount = 0 AndAlso PersistentDataCount = 1) Then
                        Dim valT As GH_Number = PersistentData.FirstItem(True)
                        If valT IsNot Nothing Then desiredValue = valT.Value
                    End If

                    For Each entry As NamedValue In m_namedValues
                        Dim formattedValue As String = "NaN"
                        ' A NaN preset prints as "NaN". In degree mode a radian preset is shown
                        ' converted, so pi appears as 180°.
                        If (Not Double.IsNaN(entry.Value)) Then
                            If (AngleParameter) Then
                                If UseDegrees Then
                                    formattedValue = String.Format("{0}°", GH_Format.FormatDouble(Rhino.RhinoMath.ToDegrees(entry.Value)))
                                Else
                                    formattedValue = String.Format("{0} ㎭", GH_Format.FormatDouble(entry.Value))
                                End If
                            Else
                                formattedValue = String.Format("{0}", GH_Format.FormatDouble(entry.Value))
                            End If
                        End If

                        Dim text = String.Empty
                        ' An unnamed preset shows only its value, while a named one shows as "Name
                        ' (value)".
                        If (String.IsNullOrEmpty(entry.Name)) Then text = formattedValue Else text = String.Format("{0} ({1})", entry.Name, formattedValue)
                        ' The item is enabled only when no wires feed the parameter. It is checked
                        ' when the preset equals the current value, which is stored in degrees
                        ' under UseDegrees and so is turned back into radians first. The Tag
                        ' carries the preset struct for the click handler.
                        Menu_AppendItem(menu, text, AddressOf Menu_NamedValueClicked, SourceCount = 0, entry.Value = If(AngleParameter AndAlso UseDegrees, Rhino.RhinoMath.ToRadians(desiredValue), desiredValue)).Tag = entry
                    Next
                End If

                Menu_AppendSeparator(menu)

                Menu_AppendDestroyPersistent(menu)
                Menu_AppendInternaliseData(menu)
                Menu_AppendExtractParameter(menu)
                Menu_AppendExpression(menu)
            End If

            ' The Degrees toggle is added for every angle parameter, with or without presets, and
            ' is then handed to Menu_MoveItem together with the names of the data-tree items.
            If AngleParameter Then
                Menu_MoveItem(
                    Menu_AppendItem(menu, "Degrees", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, UseDegrees),
                    "Simplify", "Graft", "Flatten", "Reverse"
                )
            End If
        End Sub
        Private Sub Menu_NamedValueClicked(ByVal sender As Object, ByVal e As EventArgs)
            Dim item = TryCast(sender, ToolStripMenuItem)
            ' Any sender or Tag of another kind is ignored without recording undo.
            If item Is Nothing Then Return
            If item.Tag Is Nothing Then Return
            If Not TypeOf (item.Tag) Is NamedValue Then Return
            Dim value As NamedValue = DirectCast(item.Tag, NamedValue)
            RecordUndoEvent("Set: " + value.Name)

            PersistentData.Clear()
            ' Persistent data is replaced by the single preset value. Presets are radians, so in
            ' degree mode the value is stored converted, which matches the checked-state test in
            ' the menu.
            PersistentData.Append(New GH_Number(If(AngleParameter AndAlso UseDegrees, Rhino.RhinoMath.ToDegrees(value.Value), value.Value)))

            ExpireSolution(True)
        End Sub
        Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)
            If UseDegrees Then
                RecordUndoEvent("Use Radians")
            Else
                RecordUndoEvent("Use Degrees")
            End If
            ' The flag flips before the loop, so the conversion follows the new mode: switching on
            ' turns 3.14159 into 180, and switching off turns 180 back into 3.14159.
            UseDegrees = Not UseDegrees
            For Each x As GH_Number In Me.PersistentData

                If x IsNot Nothing Then
                    x.Value = If(UseDegrees, Rhino.RhinoMath.ToDegrees(x.Value), Rhino.RhinoMath.ToRadians(x.Value))

                End If
            Next
            ExpireSolution(True)
        End Sub
        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim item As ToolStripMenuItem
            Dim text As String = ""

            ' The text box is prefilled only when there is exactly one persistent value; otherwise
            ' it starts empty.
            If PersistentDataCount = 1 Then
                Dim first As GH_Number = PersistentData.FirstItem(False)
                If Not first Is Nothing Then text = first.ToString
            End If

            item = New ToolStripMenuItem(String.Format("Set {0}", TypeName))
            Menu_AppendTextItem(item.DropDown, text, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)

            Return item
        End Function
        Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
            ' An empty box is not flagged as an error.
            If text.Length = 0 Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
                Return
            End If

            Dim content As String = text
            Dim x As Double = 0.0
            ' This uses the same Secondary conversion as the Enter handler, so red text signals
            ' input that would not be stored.
            If (GH_Convert.ToDouble(content, x, GH_Conversion.Secondary)) Then
                sender.TextBoxItem.ForeColor = SystemColors.WindowText
            Else
                sender.TextBoxItem.ForeColor = Color.Red
            End If
        End Sub
        Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter

                    Dim content As String = sender.Text
                    ' The rewritten text is written back into the box so the user sees the form
                    ' that gets parsed.
                    content = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(content)

                    sender.Text = content
                    e.Handled = True

                    ' Data is cleared before parsing, so text that fails to convert leaves the
                    ' parameter with no persistent value.
                    PersistentData.Clear()
                    Dim x As Double = 0.0
                    If (GH_Convert.ToDouble(content, x, GH_Conversion.Secondary)) Then
                        PersistentData.Append(New GH_Number(x))
                    End If

                    Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
                    ' Shift alone or Control alone closes the menu after committing. The
                    ' comparison is exact, so Shift plus Control together keeps it open.
                    If (System.Windows.Forms.Control.ModifierKeys = Keys.Shift OrElse System.Windows.Forms.Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()

                    Me.ExpireSolution(True)
                Case Keys.Escape
                    ' Escape closes the menu without touching the data.
                    sender.CloseEntireMenuStructure()
            End Select
        End Sub
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Menu_CreateMultilineTextEditItem()
        End Function

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html = New GH_HtmlFormatter(Me) With {.Title = "Double parameter",
            .Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). " & "Double parameters are capable of storing persistent data. " & "You can set the persistent records through the parameter menu.",
            .ContactURI = "https://forum.example/"}
            ' The remarks describe expression results that are not numbers becoming NaN entries,
            ' which keeps list lengths unchanged.
            html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " &
                "Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). " &
                "<BR> " & System.Environment.NewLine &
                "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            Return html.HtmlFormat()
        End Function

        Public Sub AddNamedValue(ByVal name As String, ByVal value As Double)
            ' The list is created on first use because ClearNamedValues sets it back to Nothing.
            If (m_namedValues Is Nothing) Then m_namedValues = New List(Of NamedValue)()
            ' An unnamed preset replaces any earlier preset with an equal value, while a named one
            ' replaces any preset whose name matches ignoring case. For example, adding ("Half",
            ' 0.5) after ("half", 1) leaves only ("Half", 0.5), appended at the end.
            If String.IsNullOrEmpty(name) Then
                ' The loop runs backwards so that RemoveAt does not shift entries that are still
                ' to be checked.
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
            ' Dropping the list makes HasNamedValues false, so the menu never walks a missing
            ' list.
            m_namedValues = Nothing
        End Sub
        Public ReadOnly Property HasNamedValues() As Boolean
            Get
                Return If(m_namedValues Is Nothing, False, m_namedValues.Count > 0)
            End Get
        End Property

        Private m_namedValues As List(Of NamedValue)
        ''' <summary>
        ''' A value type stored in a menu item's Tag is boxed, so the handler unboxes its own copy.
        ''' </summary>
        Private Structure NamedValue
            Public Name As String
            Public Value As Double
            Public Sub New(ByVal name As String, ByVal value As Double)
                Me.Name = name
                Me.Value = value
            End Sub
        End Structure

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' A new Guid is built from the same literal on every call, so the value never
                ' varies.
                Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
            End Get
        End Property

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' The key is written only for angle parameters, and Read relies on its presence to
            ' tell the two kinds apart.
            If AngleParameter Then writer.SetBoolean("UseDegrees", UseDegrees)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' The field is set to False before the lookup. The lookup's success alone then decides
            ' AngleParameter, so a file without the key clears angle mode. Fields are assigned
            ' directly, so the UseDegrees setter's Description rewriting does not run on load.
            m_useDegrees = False
            m_angleParameter = reader.TryGetBoolean("UseDegrees", m_useDegrees)
            Return MyBase.Read(reader)
        End Function
    End Class
End Namespace
