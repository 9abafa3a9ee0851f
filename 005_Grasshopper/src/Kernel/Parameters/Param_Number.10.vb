' Number parameter that holds doubles, supports post-processing expressions and has an optional
' angle mode with a degrees toggle. Casting accepts doubles and integers directly, and conversion
' to and from GH_Variant lets the expression machinery work on the values. In angle mode a Degrees
' menu item flips UseDegrees, which rewrites the description, adds a state tag and is saved and
' loaded with the document. Single values are typed into a menu text box that turns red while the
' text cannot be parsed. On Return the text replaces all persistent data.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Grasshopper parameter type for Number structures.
  ''' </summary>
  Public Class Param_Number
    Inherits GH_ExpressionParam(Of GH_Number)

    Public Sub New()
      ' Arguments are name, nickname, description, category and subcategory.
      MyBase.New("Number", "Num", "Contains a collection of floating point numbers", "Params", "Primitive")
    End Sub

    Protected Overrides Function InstantiateT() As GH_Number
      Return New GH_Number()
    End Function
    ''' <summary>
    ''' A boxed Double is wrapped as is and a boxed Integer is widened, so 3 becomes 3.0; any other
    ''' type yields Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Number
      If TypeOf data Is Double Then
        Return New GH_Number(DirectCast(data, Double))
      End If
      If TypeOf (data) Is Integer Then
        Return New GH_Number(CDbl(CInt(data)))
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Always cancels: numbers are not picked from the viewport and are set through the menu
    ''' instead.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Number) As Getters.GH_GetterResult
      Return Getters.GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of Types.GH_Number)) As Getters.GH_GetterResult
      Return Getters.GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' A null number becomes an empty variant instead of throwing.
    ''' </summary>
    Protected Overrides Function ConvertT2Var(T As GH_Number) As GH_Variant
      If (T Is Nothing) Then Return New GH_Variant()
      Return New GH_Variant(T.Value)
    End Function
    ''' <summary>
    ''' Only double and int variants map back to numbers; any other variant type gives Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(var As GH_Variant) As GH_Number
      Select Case var.Type
        Case GH_VariantType.[double] : Return New GH_Number(var._Double)
        Case GH_VariantType.[int] : Return New GH_Number(CType(var._Int, Double))
        Case Else : Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' Turns on the Degrees menu item, the degrees state tag and saving of UseDegrees.
    ''' </summary>
    Private m_angleParameter As Boolean = False
    Public Property AngleParameter() As Boolean
      Get
        Return m_angleParameter
      End Get
      Set(ByVal value As Boolean)
        m_angleParameter = value
      End Set
    End Property
    Private m_useDegrees As Boolean = False
    Public Property UseDegrees() As Boolean
      Get
        Return m_useDegrees
      End Get
      Set(ByVal value As Boolean)
        ' Returning early on an unchanged value keeps repeated sets from touching the description.
        If m_useDegrees = value Then Return
        m_useDegrees = value

        ' Plain case-sensitive replacement in both spellings, so "Angle in radians" becomes "Angle
        ' in degrees" and back; text without these words stays unchanged.
        If value Then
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
        Dim l As GH_StateTagList = MyBase.StateTags
        ' The degrees tag appears only for angle parameters that currently use degrees.
        If AngleParameter AndAlso UseDegrees Then
          l.Add(New GH_StateTag_Degrees())
        End If
        Return l
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Number_24x24
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      If (AngleParameter = True) Then
        Dim m As ToolStripMenuItem = Nothing
        ' The item is checked when UseDegrees is on and is placed relative to the items named
        ' Simplify, Graft, Flatten and Reverse.
        m = GH_DocumentObject.Menu_AppendItem(menu, "Degrees", AddressOf Menu_DegreesClicked, My.Resources.Res_ContextMenu.Modifier_Degrees_16x16, True, UseDegrees)
        GH_DocumentObject.Menu_MoveItem(m, "Simplify", "Graft", "Flatten", "Reverse")
      End If
    End Sub
    Private Sub Menu_DegreesClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo name describes the state being switched to: while in degrees the action is
      ' recorded as "Use Radians".
      If (UseDegrees) Then Me.RecordUndoEvent("Use Radians") Else Me.RecordUndoEvent("Use Degrees")
      UseDegrees = Not UseDegrees
      ' Values depend on the unit, so the solution is expired to recompute.
      Me.ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim initial_value As String = ""
      ' The text box is prefilled only when exactly one persistent value exists; otherwise it
      ' starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim val As GH_Number = Me.PersistentData.FirstItem(False)
        If val IsNot Nothing Then initial_value = val.ToString()
      End If
      Dim item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      Dim ctxTex As ToolStripTextBox = GH_DocumentObject.Menu_AppendTextItem(item.DropDown, initial_value, New GH_MenuTextBox.KeyDownEventHandler(AddressOf Menu_SingleDoubleValueKeyDown), New GH_MenuTextBox.TextChangedEventHandler(AddressOf Menu_SingleDoubleValueTextChanged), True, 200, True)
      Return item
    End Function
    Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      ' Empty text is not marked as an error; the colour is reset to normal.
      If (text.Length = 0) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If
      Dim str As String = text
      Dim num As Double = 0.0
      ' Secondary conversion parses text, so "2.5" stays normal while "abc" turns the text red.
      If GH_Convert.ToDouble(str, num, GH_Conversion.Secondary) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If
      DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
    End Sub
    Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Return
          Dim str As String = sender.Text
          ' The text is rewritten into its interface form and written back to the box before it is
          ' parsed.
          str = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(str)
          sender.Text = str
          e.Handled = True
          ' Existing values are cleared first, so text that fails to parse leaves the parameter
          ' with no persistent data.
          Me.PersistentData.Clear()
          Dim num As Double = 0.0
          If GH_Convert.ToDouble(str, num, GH_Conversion.Secondary) Then Me.PersistentData.Append(New GH_Number(num))
          ' Listeners are told the persistent data changed before the solution is expired.
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' Holding Shift or Control while pressing Return closes the whole menu; a plain Return
          ' leaves it open for further edits.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          Me.ExpireSolution(True)

        Case Keys.Escape
          ' Escape closes the menu without changing any data.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Several values are edited in a multiline text editor instead of a single text box.
      Return Menu_CreateMultilineTextEditItem()
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Double parameter"
      html.Description = "Represents a collection of double-precision floating point values (it has got nothing to do with two of anything). Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu." 'About
      html.ContactURI = "support@plugin-vendor.example"
      html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & System.Environment.NewLine & "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set in order to avoid list mismaching down the line.") ' remark
      html.AddRemark("Double parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types), an accurate conversion takes place. When confronted with Strings, a textual evaluation is performed.") ' remark
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion") ' remark
      Return html.HtmlFormat
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
      End Get
    End Property

#Region "De/serialisation"
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If (Me.AngleParameter = True) Then
        ' UseDegrees is written only for angle parameters.
        writer.SetBoolean("UseDegrees", Me.UseDegrees)
      End If
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The field is reset and set directly, so a file without the key loads as radians and the
      ' description is not rewritten by the property setter.
      m_useDegrees = False
      reader.TryGetBoolean("UseDegrees", m_useDegrees)
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class
End Namespace
