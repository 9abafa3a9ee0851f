' Holds floating point values, turning boxed Double and Integer values and expression variants
' into GH_Number items and back again. An optional angle mode adds three things: a Degrees toggle
' in the context menu, a degree state tag on the parameter, and a swap of the words radians and
' degrees in the description. The UseDegrees flag is saved only in angle mode and is reset to
' False before each read. Single persistent values are typed into a one-line menu box that tints
' text it cannot convert red while typing. On Enter the box replaces all persistent data with the
' parsed number and expires the solution.
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents an indexed list of floating point types.
  ''' </summary>
  Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

#Region " Constructors "
    ''' <summary>
    ''' Initializes a new GH_Number type.
    ''' </summary>
    Sub New()
      MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
    End Sub
#End Region

#Region " Implement Accessor methods "
    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number
    End Function
    ''' <summary>
    ''' Only a boxed Double or a boxed Integer is taken here; anything else, including Single or
    ''' Long, yields Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      If TypeOf (data) Is Double Then
        Return New GH_Number(DirectCast(data, Double))
      End If
      If TypeOf (data) Is Integer Then
        ' An Integer of 3 becomes the number 3.0.
        Return New GH_Number(CDbl(DirectCast(data, Integer)))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Numbers cannot be picked from the viewport, so both prompts cancel at once.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Number) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Number)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

#Region "Overide convert functions"
    Protected Overrides Function ConvertT2Var(ByVal T As GH_Number) As GH_Variant
      ' A null item becomes a default variant rather than raising.
      If T Is Nothing Then Return New GH_Variant
      Return New GH_Variant(T.Value)
    End Function
    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Number
      Select Case var.Type
        Case GH_VariantType.int
          Return New GH_Number(CDbl(var._Int))
        Case GH_VariantType.double
          Return New GH_Number(var._Double)
      End Select
      ' Any variant type other than int or double yields Nothing.
      Return Nothing
    End Function
#End Region

#Region "Tags and Menus"
    ''' <summary>
    ''' Enables angle behaviour: the Degrees menu item, the degree state tag and the saving of
    ''' UseDegrees all depend on this flag.
    ''' </summary>
    Private m_angleParameter As Boolean = False
    ''' <summary>
    ''' Gets or sets a value indicating whether or not this parameter is an angle, in 
    ''' which case it– and it's user interface– supports angle modifiers (radians/degrees).
    ''' </summary>
    Public Property AngleParameter() As Boolean
      Get
        Return m_angleParameter
      End Get
      Set(ByVal value As Boolean)
        m_angleParameter = value
      End Set
    End Property

    Private m_useDegrees As Boolean = False
    ''' <summary>
    ''' Gets or sets a value indicating whether this parameter prefers to 
    ''' display its values in Degrees instead of the default Radians.
    ''' <para>This value only has an effect if <see cref="AngleParameter"/> is also set to True.</para>
    ''' </summary>
    Public Property UseDegrees() As Boolean
      Get
        Return m_useDegrees
      End Get
      Set(ByVal value As Boolean)
        ' Returning early on an unchanged value keeps the description from being rewritten a
        ' second time.
        If (m_useDegrees = value) Then
          Return
        End If
        m_useDegrees = value
        If value Then
          ' These are plain case-sensitive replacements, lower case first and then capitalised, so
          ' "Angle in radians" becomes "Angle in degrees"; other casings such as "RADIANS" are
          ' left alone.
          Description = Description.Replace("radians", "degrees")
          Description = Description.Replace("Radians", "Degrees")
        Else
          Description = Description.Replace("degrees", "radians")
          Description = Description.Replace("Degrees", "Radians")
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property StateTags() As Grasshopper.GUI.GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        ' The tag appears only when both flags are set, which matches the rule that UseDegrees has
        ' no effect outside angle mode.
        If Me.AngleParameter AndAlso Me.UseDegrees Then
          Dim tag As New GH_StateTag_Degrees
          tags.Add(tag)
        End If
        Return tags
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      If Me.AngleParameter Then
        ' The item starts checked when UseDegrees is already true, and is then placed relative to
        ' the Simplify, Graft, Flatten and Reverse items.
        Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Degrees", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, Me.UseDegrees)
        Menu_MoveItem(item, "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub
    Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo record is named after the state being switched to and is written before the
      ' toggle, so undoing restores the earlier unit.
      If Me.UseDegrees = True Then
        RecordUndoEvent("Use Radians")
      Else
        RecordUndoEvent("Use Degrees")
      End If

      Me.UseDegrees = Not Me.UseDegrees
      ' Expires the solution so the next solve picks up the toggled flag.
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim str As String = ""
      Dim gh As GH_Number
      ' The box is prefilled only when exactly one persistent value exists; with none or with
      ' several it starts blank.
      If Me.PersistentDataCount = 1 Then
        gh = PersistentData.FirstItem(False)
        If gh IsNot Nothing Then str = gh.ToString
      End If

      Dim set_item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Key presses commit or cancel through Menu_SingleDoubleValueKeyDown, and each edit is
      ' checked by Menu_SingleDoubleValueTextChanged.
      Menu_AppendTextItem(set_item.DropDown, str, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)

      Return set_item
    End Function
    Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      ' Empty text keeps the normal colour because committing it simply clears the persistent
      ' data.
      If (text.Length = 0) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        Dim new_text As String = text
        Dim number As Double = 0
        If (GH_Convert.ToDouble(new_text, number, GH_Conversion.Secondary)) Then
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Else
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
        End If
      End If
    End Sub
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Return
          Dim boxText As String = sender.Text
          ' The text is rewritten for display and written back into the box, and the parse below
          ' uses this rewritten form.
          boxText = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(boxText)
          sender.Text = boxText
          e.Handled = True
          ' Persistent data is cleared before parsing, so text that fails to convert leaves the
          ' parameter with no persistent value rather than the old one.
          PersistentData.Clear()

          Dim number As Double
          If GH_Convert.ToDouble(boxText, number, GH_Conversion.Secondary) Then PersistentData.Append(New GH_Number(number))

          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Plain Enter keeps the menu open for further edits. Enter closes the whole menu tree
          ' only with exactly Shift or exactly Control held, because the comparison needs an exact
          ' modifier match.
          If (Control.ModifierKeys = Keys.Shift) OrElse (Control.ModifierKeys = Keys.Control) Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)
        Case Keys.Escape
          ' Escape closes the menus without touching persistent data.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Several values are edited in the multiline text editor item instead.
      Return Menu_CreateMultilineTextEditItem()
    End Function
#End Region

#Region " Help "
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Double parameter"
      html.Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "support@plugin.example"
      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " + Environment.NewLine + "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The key is written only in angle mode; Read treats a missing key as False.
      If Me.AngleParameter Then writer.SetBoolean("UseDegrees", Me.UseDegrees)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The field is reset first because TryGetBoolean leaves it untouched when the key is absent.
      ' Assigning the field directly also skips the description rewrite done by the UseDegrees
      ' setter.
      m_useDegrees = False
      reader.TryGetBoolean("UseDegrees", m_useDegrees)
      Return MyBase.Read(reader)
    End Function
  End Class
End Namespace
