' Stores integer values for a node graph. It converts incoming objects and expression variants to
' GH_Integer, and lets the user set one local value by typing or by picking from a list of named
' values. The named values (m_namedValues) are set through AddNamedValue and ClearNamedValues.
' They also decide which context menu AppendAdditionalMenuItems builds, and
' VolatileDataDescription uses them to swap matching numbers in the data description for their
' names. Every menu edit replaces the persistent data, then calls ExpireSolution(True) so the new
' value flows downstream.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Component parameter is both a IGH_Param object and a templated type.
  ''' </summary>
  Public Class Param_Integer
    Inherits GH_ExpressionParam(Of GH_Integer)

#Region "Constructor"

    Public Sub New()
      MyBase.New( _
          "Integer", _
          "Int", _
          "Contains a collection of integer numbers", _
          "Params", _
          "Primitive")
    End Sub

#End Region

#Region "Implementation"

    Protected Overrides Function InstantiateT() As GH_Integer
      Return New GH_Integer()
    End Function

    ''' <summary>
    ''' Only a boxed Integer is cast directly; returning Nothing for anything else hands the object
    ''' on to whatever general conversion the base class performs.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Integer
      If TypeOf data Is Integer Then _
        Return New GH_Integer(DirectCast(data, Integer))
      Return Nothing
    End Function

    ''' <summary>
    ''' Interactive picking is not offered for integers, so both prompts report cancel and leave the
    ''' value untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Integer) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Integer)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function ConvertT2Var(ByVal T As GH_Integer) As GH_Variant
      If (T Is Nothing) Then Return New GH_Variant
      Return New GH_Variant(T.Value)
    End Function

    ''' <summary>
    ''' Integer variants are copied as they are. Double variants go through Convert.ToInt32, which
    ''' rounds to the nearest integer with ties going to the even one (2.5 becomes 2, 3.5 becomes 4)
    ''' and throws OverflowException for NaN or values outside the Int32 range. Any other variant
    ''' type yields Nothing.
    ''' </summary>
    Protected Overrides Function ConvertVar2T(ByVal var As GH_Variant) As GH_Integer
      If (var Is Nothing) Then Return Nothing
      If (var.Type = GH_VariantType.int) Then
        Return New GH_Integer(var._Int)
      ElseIf (var.Type = GH_VariantType.double) Then
        Return New GH_Integer(Convert.ToInt32(var._Double))
      Else
        Return Nothing
      End If
    End Function

#End Region

#Region "UI methods"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Integer_24x24
      End Get
    End Property

#End Region

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)

      ' Without named values the base class builds the standard menu. With them, the standard
      ' entries are rebuilt here so the named list can appear where the value editors would
      ' otherwise be.
      If Not HasNamedValues Then
        MyBase.AppendAdditionalMenuItems(menu)
        Return
      End If

      'Add other menu items
      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)
      Menu_AppendReverseParameter(menu)
      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      'Add in persistent data
      If ((Kind = GH_ParamKind.input) OrElse (Kind = GH_ParamKind.floating)) Then

        ' Placeholder compared against each named value to decide its check mark. It is replaced
        ' only when the parameter has no incoming wires and exactly one persistent item, so a
        ' wired or multi-valued parameter normally shows no check.
        Dim current_value As Integer = -2147483647
        If ((SourceCount = 0) AndAlso (PersistentDataCount = 1)) Then
          Dim first As GH_Integer = PersistentData.FirstItem(True)
          If (first IsNot Nothing) Then
            current_value = first.Value
          End If
        End If


        For Each item As NamedValue In m_namedValues
          ' Named items are enabled only while SourceCount is 0, because wired input would
          ' override any persistent value they set. The NamedValue is stored in Tag so the click
          ' handler knows which value was picked.
          Dim mi As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, item.Name, AddressOf Menu_NamedValueClicked, (SourceCount = 0), (item.Value = current_value))
          mi.Tag = item
        Next

      End If

      'Add destroy and internalise
      GH_DocumentObject.Menu_AppendSeparator(menu)
      Menu_AppendDestroyPersistent(menu)
      Menu_AppendInternaliseData(menu)
      Menu_AppendExtractParameter(menu)

      Menu_AppendExpression(menu)

    End Sub

#Region "Named values"

    ''' <summary>
    ''' Ignores clicks from anything other than a menu item tagged with a NamedValue. It records
    ''' undo before changing the data, so undo restores the previous persistent set, and then
    ''' replaces that set with the single chosen value.
    ''' </summary>
    Private Sub Menu_NamedValueClicked(sender As Object, e As EventArgs)
      Dim menuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If menuItem Is Nothing Then Return
      If menuItem.Tag Is Nothing Then Return
      If Not TypeOf menuItem.Tag Is NamedValue Then Return

      Dim item As NamedValue = DirectCast(menuItem.Tag, NamedValue)
      RecordUndoEvent("Set: " & item.Name)
      PersistentData.Clear()
      PersistentData.Append(New GH_Integer(item.Value))
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Name and value pair shown as one menu entry. Names are kept unique without regard to case,
    ''' but two names may share a value.
    ''' </summary>
    Private Structure NamedValue
      Public Sub New(ByVal name As String, ByVal value As Integer)
        Me.Name = name
        Me.Value = value
      End Sub
      Public Name As String
      Public Value As Integer
    End Structure
    Private m_namedValues As List(Of NamedValue)

    ''' <summary>
    ''' Walks backwards so RemoveAt does not shift entries that have not been checked yet. Re-adding
    ''' an existing name, such as "on" after "On", removes the old entry and appends the new one at
    ''' the end of the list.
    ''' </summary>
    Public Sub AddNamedValue(ByVal name As String, ByVal value As Integer)
      If m_namedValues Is Nothing Then m_namedValues = New List(Of NamedValue)

      For i As Integer = m_namedValues.Count - 1 To 0 Step -1
        Dim item As NamedValue = m_namedValues(i)
        If item.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then m_namedValues.RemoveAt(i)
      Next

      m_namedValues.Add(New NamedValue(name, value))
    End Sub

    ''' <summary>
    ''' Setting the list to Nothing makes HasNamedValues False, which restores the base menu.
    ''' </summary>
    Public Sub ClearNamedValues()
      m_namedValues = Nothing
    End Sub

    Public ReadOnly Property HasNamedValues As Boolean
      Get
        If m_namedValues Is Nothing Then Return False
        Return m_namedValues.Count > 0
      End Get
    End Property

#End Region

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim strValue As String = ""

      ' The text box is prefilled only when exactly one persistent value exists; otherwise it
      ' starts empty.
      If (Me.PersistentDataCount = 1) Then
        Dim first As GH_Integer = Me.PersistentData.FirstItem(False)
        If (first IsNot Nothing) Then
          strValue = first.ToString
        End If
      End If

      Dim menu_item = New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      GH_DocumentObject.Menu_AppendTextItem(menu_item.DropDown, strValue, AddressOf MenuSingleIntegerValueKeyDown, AddressOf MenuSingleIntegerValueTextChanged, True, 200, True)
      Return menu_item
    End Function

    ''' <summary>
    ''' Only colours the text box and never touches the data. Empty text counts as valid because
    ''' committing it simply clears the value. Text that GH_Convert cannot read as an Int32 under
    ''' secondary conversion turns red.
    ''' </summary>
    Private Sub MenuSingleIntegerValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      ' Validate textual user input of a specific text field.
      If (text.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim val As New Integer
        Dim str = text
        If GH_Convert.ToInt32(str, val, GH_Conversion.Secondary) Then
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub

    ''' <summary>
    ''' Enter rewrites the text for display and writes it back into the box, then clears the
    ''' persistent data and parses the text. If parsing fails the parameter is left empty rather
    ''' than keeping its old value. Holding Shift or Control while pressing Enter also closes the
    ''' whole menu; a plain Enter keeps it open for further edits.
    ''' </summary>
    Private Sub MenuSingleIntegerValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)

      Select Case e.KeyCode

        Case Keys.Enter

          ' Commit user input values to the data tree.
          Dim txt = sender.Text
          txt = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(txt)
          sender.Text = txt
          e.Handled = True

          Me.PersistentData.Clear()
          Dim val As Integer
          If GH_Convert.ToInt32(txt, val, GH_Conversion.Secondary) Then Me.PersistentData.Append(New GH_Integer(val))
          ' Raises the persistent-data change before expiring the solution, so listeners see the
          ' new data before the recompute starts.
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)

          If (((Control.ModifierKeys = Keys.Shift) _
                        OrElse (Control.ModifierKeys = Keys.Control))) Then
            sender.CloseEntireMenuStructure()
          End If
          Me.ExpireSolution(True)

        Case Keys.Escape
          ' Close the entire menu structure.
          sender.CloseEntireMenuStructure()

      End Select
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return MyBase.Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Each line that parses as a whole integer is replaced by the name of the first named value
    ''' with that value, and other lines are kept as they are. Splitting on both CR and LF with
    ''' RemoveEmptyEntries drops blank lines. Example: with ("Off",0) and ("On",1), the text "0",
    ''' "1", "5" becomes "Off", "On", "5".
    ''' </summary>
    Protected Overrides Function VolatileDataDescription() As String
      Dim baseDescription As String = MyBase.VolatileDataDescription()
      If Me.HasNamedValues AndAlso Not String.IsNullOrWhiteSpace(baseDescription) Then
        Dim lines() As String = baseDescription.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To lines.Length - 1
          Dim val As Integer = 0
          If Integer.TryParse(lines(i), val) Then
            For Each item As NamedValue In m_namedValues
              If item.Value = val Then
                lines(i) = item.Name
                Exit For
              End If
            Next
          End If
        Next
        baseDescription = String.Join(Environment.NewLine, lines)
      End If
      Return baseDescription
    End Function

#Region "Inherited from GH_Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim h As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      h.Title = "Integer parameter"
      h.Description = "Represents a collection of Integer numeric values. Integer parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      h.ContactURI = "contact@params.example"
      h.AddRemark("Integer values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). <BR> " & Environment.NewLine & "If the result of an expression is not a valid number, the corresponding data entry will be set to zero and a warning will be added to the parameter. The value will not be removed from the data set in order to avoid list mismaching down the line.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("Integer parameters accept data in multiple formats. When confronted with numeric data (both integer types and floating point types) a rounding conversion takes place. When confronted with Strings, a textual evaluation is performed. All floating point input is rounded to the nearest integer value.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return h.HtmlFormat()
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2E3AB970-8545-46bb-836C-1C11E5610BCE}")
      End Get
    End Property
  End Class

End Namespace
