' Defines the number parameter, which wraps doubles as GH_Number goo, converts between that goo
' and expression variants, and lets the user type a single value through its menu. Typed text is
' checked on every keystroke by colouring the box. On Return it is parsed into the persistent
' data, which is cleared first, and then a change notification is raised and the solution is
' expired. An optional angle mode adds a Degrees menu toggle, a state tag and a word swap in the
' description. Its setting is saved only for angle parameters but is read back for any.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters

  ''' <summary>
  ''' Represents a floating point number parameter.
  ''' </summary>
  Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

    Public Sub New()
      MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
    End Sub

#Region " Custom UI "

    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number()
    End Function

    ''' <summary>
    ''' This is a fast path for raw CLR numbers. A boxed Double is wrapped as it is and a boxed
    ''' Integer is widened, so 3 becomes 3.0. Any other type, such as Single or Long, returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      If TypeOf (data) Is Double Then Return New GH_Number(DirectCast(data, Double))
      If TypeOf (data) Is Integer Then Return New GH_Number(CDbl(DirectCast(data, Integer)))
      Return Nothing
    End Function

    ''' <summary>
    ''' Prompt the user to create a new instance of this parameter.
    ''' </summary>
    ''' <param name="value">New instance created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      ' No picker is shown; the call reports cancel and leaves value untouched.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user to create one or more instances of this parameter.
    ''' </summary>
    ''' <param name="value">New instances created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
      ' A Nothing item becomes a default-constructed variant instead of being dereferenced.
      If T Is Nothing Then Return New GH_Variant()
      Return New GH_Variant(T.Value)
    End Function

    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Number
      ' Only int and double variant results become numbers, so an int 2 gives 2.0; any other
      ' variant type yields Nothing.
      Select Case var.Type
        Case GH_VariantType.int : Return New GH_Number(CDbl(var._Int))
        Case GH_VariantType.double : Return New GH_Number(var._Double)
      End Select
      Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' This opt-in flag enables the degree/radian behaviour: the menu toggle, the state tag and
    ''' saving UseDegrees to file.
    ''' </summary>
    Private m_angleParameter As Boolean = False

    Public Property AngleParameter As Boolean
      Get
        Return m_angleParameter
      End Get
      Set(value As Boolean)
        m_angleParameter = value
      End Set
    End Property

    Private m_useDegrees As Boolean = False
    Public Property UseDegrees As Boolean
      Get
        Return m_useDegrees
      End Get
      Set(value As Boolean)
        ' The early exit means assigning the current value again does not touch Description.
        If (m_useDegrees = value) Then
          Return
        End If
        m_useDegrees = value
        ' The description is rewritten word for word in both casings, so "Angle in radians"
        ' becomes "Angle in degrees". Text without those words is left unchanged.
        If value Then
          Description = Description.Replace("radians", "degrees")
          Description = Description.Replace("Radians", "Degrees")
        Else
          Description = Description.Replace("degrees", "radians")
          Description = Description.Replace("Degrees", "Radians")
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim list As GH_StateTagList = MyBase.StateTags
        ' The degrees tag needs both flags, so UseDegrees set on a non-angle parameter shows no
        ' tag.
        If (Me.AngleParameter AndAlso Me.UseDegrees) Then
          Dim tag As New GH_StateTag_Degrees()
          list.Add(tag)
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
        Return My.Resources.Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The Degrees item appears only for angle parameters and is checked when UseDegrees is on.
      ' Menu_MoveItem is then given the captions of existing items to place it among them.
      If Me.AngleParameter Then
        Dim toolStripItem As ToolStripItem = GH_DocumentObject.Menu_AppendItem(CType(menu, ToolStrip), "Degrees", New EventHandler(AddressOf Me.Menu_DegreesClicked), My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees)
        GH_DocumentObject.Menu_MoveItem(toolStripItem, "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub

    Private Sub Menu_DegreesClicked(sender As Object, e As EventArgs)
      ' The undo entry is named after the unit being switched to. The solution is expired after
      ' the toggle so that results are recomputed.
      If Me.UseDegrees Then
        Me.RecordUndoEvent("Use Radians")
      Else
        Me.RecordUndoEvent("Use Degrees")
      End If
      Me.UseDegrees = Not Me.UseDegrees
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim txt As String = ""
      ' The box is prefilled only when exactly one persistent value exists; with zero values or
      ' several it starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim param As GH_Number = Me.PersistentData.FirstItem(False)
        If (param IsNot Nothing) Then
          txt = param.ToString
        End If
      End If
      Dim toolstripMenuItem As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      GH_DocumentObject.Menu_AppendTextItem(toolstripMenuItem.DropDown, txt, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Me.Menu_SingleDoubleValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Me.Menu_SingleDoubleValueTextChanged), True, 200, True)
      Return toolstripMenuItem
    End Function

    Protected Sub Menu_SingleDoubleValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' An empty box is shown as valid because committing it simply clears the persistent data.
      If (text.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If
      Dim str As String = text
      Dim number As Double = 0
      ' Red text marks input that GH_Convert cannot turn into a double at the Secondary conversion
      ' level. Nothing is stored until Return is pressed.
      If GH_Convert.ToDouble(str, number, GH_Conversion.Secondary) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub

    Protected Sub Menu_SingleDoubleValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Return
          Dim data As String = sender.Text
          ' The expression syntax writer rewrites the text, and the result is put back into the
          ' box. Parsing then runs on this rewritten string, not on what was typed.
          data = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(data)
          sender.Text = data
          e.Handled = True
          ' Clearing before parsing means text that fails to convert leaves the parameter with no
          ' persistent value, rather than keeping the old one.
          Me.PersistentData.Clear()
          Dim number As Double
          If GH_Convert.ToDouble(data, number, GH_Conversion.Secondary) Then
            PersistentData.Append(New GH_Number(number))
          End If
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Holding Shift or Control closes the whole menu; a plain Return leaves it open for
          ' further edits.
          If ((Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control)) Then
            sender.CloseEntireMenuStructure()
          End If
          ExpireSolution(True)
          Exit Select
        Case Keys.Escape
          ' Escape closes the menu without touching the persistent data.
          sender.CloseEntireMenuStructure()
          Exit Select
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Me.Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Builds the help page from a title, a description and three remarks, and returns the
    ''' formatter's HTML output.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {
           .Title = "Double parameter",
           .Description = "Represents a collection of double-precision floating point values " &
                     "(it has got nothing to do with two of anything). " &
                     "Double parameters are capable of storing persistent data. " &
                     "You can set the persistent records through the parameter menu.",
           .ContactURI = "https://support.example/"}

      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " &
                     "Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Environment.NewLine &
                     "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)

      html.AddRemark("Double parameters accept data in multiple formats. " &
                     "When confronted with numeric data (both integer types and floating point types), " &
                     "an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.",
                      GUI.HTML.GH_HtmlFormatterPalette.Black,
                      GUI.HTML.GH_HtmlFormatterPalette.White)

      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GUI.HTML.GH_HtmlFormatterPalette.Black,
                     GUI.HTML.GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()

    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' UseDegrees is written only for angle parameters, so other number parameters store no such
      ' key.
      If Me.AngleParameter Then
        writer.SetBoolean("UseDegrees", Me.UseDegrees)
      End If
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' The flag is reset before the lookup so that a file without the key reads as radians. The
      ' field is set directly, so the description swap in the UseDegrees setter does not run.
      Me.m_useDegrees = False
      reader.TryGetBoolean("UseDegrees", Me.m_useDegrees)
      Return MyBase.Read(reader)
    End Function

  End Class
End Namespace
