' Defines a double-precision number parameter that keeps persistent EH_Number values and can run
' each value through a user expression. Values come from command-line prompts, the one-value menu
' text box, or upstream data. OnVolatileDataCollected evaluates m_sExpression for every collected
' value, using the parameter's nickname as the variable name, and replaces the value with the
' result. The inline text box, the editor and its preview set m_sExpression and then expire the
' solution to trigger evaluation again. The expression is saved and loaded alongside the base
' parameter data.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports RMA.Rhino

Namespace Grasshopper.Kernel.Parameters
''' <summary>
''' Represents a List of Number values
''' </summary>
Public Class Param_Number
  Inherits EH_PersistentParam(Of EH_Number)

  Public Sub New()
    MyBase.New(New EH_InstanceDescription("Number", "Num", "Represents a list of double precision floating point numbers", "Params", "Primitive"), False)
  End Sub

  Protected Overrides Function InstantiateT() As EH_Number
    Return New EH_Number()
  End Function
  ''' <summary>
  ''' Asks for one number on the command line. A new EH_Number is returned through the ByRef
  ''' argument when value is Nothing; otherwise the existing instance is changed. Any other answer
  ''' returns cancel.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As EH_Number) As IRhinoCommand.result
    Dim gx As New MRhinoGetNumber
    gx.SetCommandPrompt("New numeric value")
    Dim rc As IRhinoGet.result = gx.GetNumber()
    If (rc = IRhinoGet.result.number) Then
      If (value Is Nothing) Then
        value = New EH_Number(gx.Number())
      Else
        value.Value = gx.Number()
      End If
      Return IRhinoCommand.result.success
    End If
    Return IRhinoCommand.result.cancel
  End Function
  ''' <summary>
  ''' Prompts in a loop and appends each number to the caller's list immediately. Enter at the first
  ''' prompt cancels, and Enter at a later prompt accepts what has been collected. Any other answer
  ''' cancels, leaving already-added values in the list.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByVal value As List(Of EH_Number)) As IRhinoCommand.result
    Dim gx As New MRhinoGetNumber()
    gx.AcceptNothing(True)
    Dim i As Integer = 0
    Do
      i += 1
      If (i = 1) Then
        gx.SetCommandPrompt("Specify first numeric value")
      Else
        gx.SetCommandPrompt(String.Format("Specify numeric value #{0} or press Enter to accept", i))
      End If

      Select Case gx.GetNumber()
        Case IRhinoGet.result.number
          value.Add(New EH_Number(gx.Number))
        Case IRhinoGet.result.nothing
          If (i = 1) Then
            Return IRhinoCommand.result.cancel
          Else
            Return IRhinoCommand.result.success
          End If
        Case IRhinoGet.result.[option]
          Return IRhinoCommand.result.cancel
        Case Else
          Return IRhinoCommand.result.cancel
      End Select
    Loop
  End Function
  ''' <summary>
  ''' Evaluates the expression once for each non-null collected value and writes the result back
  ''' into the same branch slot, so list lengths stay unchanged. The pass is skipped when no
  ''' expression is set.
  ''' </summary>
  Protected Overrides Sub OnVolatileDataCollected()
    If (String.IsNullOrEmpty(m_sExpression)) Then
      Return
    End If
    ' The nickname doubles as the expression variable, so an invalid name stops the pass with an
    ' error.
    If (Not EH_ExpressionParser.IsValidVariableName(Me.NickName)) Then
      Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Parameter name does not conform to expression syntax variable naming rules. If you want to use Expressions in this parameter you'll have to change the name.")
      Return
    End If

    Try
      Dim sEvaluator As String = EH_ExpressionSyntaxWriter.RewriteForEvaluator(m_sExpression)
      Dim oParser As New EH_ExpressionParser
      ' Rewriting and symbol caching happen once. After that, each item only rebinds the variable
      ' before evaluating.
      oParser.CacheSymbols(sEvaluator)

      Dim iCurrent As Integer
      Dim oValue As IEH_ParserVariant
      For Each oBranch As List(Of EH_Number) In m_VolatileData.Branches
        For iCurrent = 0 To (oBranch.Count - 1)
          If (oBranch(iCurrent) Is Nothing) Then Continue For

          oParser.ClearVariables()
          oParser.AddVariable(Me.NickName, oBranch(iCurrent).Value)
          oValue = oParser.Evaluate()

          ' Any numeric result is stored as a Double with no rounding or clamping. For example, a
          ' value of 4 with an expression that halves it gives 2.0.
          If (oValue.IsNumeric) Then
            oBranch(iCurrent) = New EH_Number(oValue.VariantToDouble())
          Else
            Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Warning, String.Format("Expression did not return a numeric value for {0}", oBranch(iCurrent)))
            ' A non-numeric result produces a warning, and the slot gets a new NaN number rather
            ' than being removed.
            oBranch(iCurrent) = New EH_Number(Double.NaN)
          End If
        Next
      Next
    Catch ex As Exception
      ' An exception stops the pass at the failing item. Values processed before it keep their
      ' results.
      AddRuntimeMessage(EH_RuntimeMessageLevel.Error, String.Format("Expression generated an error: {0}", ex.Message))
    End Try
  End Sub

  Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Resources.Default_24x24_DoubleParameter
    End Get
  End Property

  ''' <summary>
  ''' Input parameters get an Expression submenu with the editor entry and an inline text box.
  ''' Output parameters only show the base items.
  ''' </summary>
  Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
    MyBase.Menu_AppendDerivedItems(iMenu)

    If (Kind(False) = EH_ParamKind.output) Then Return
    EH_DefinitionObject.Menu_AppendSeparator(iMenu)

    Dim sExpression As String = m_sExpression
    If (sExpression Is Nothing) Then sExpression = ""
    Dim oExpressionMenu As ToolStripMenuItem
    oExpressionMenu = EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Expression", Nothing, Nothing, Nothing, True, False)

    EH_DefinitionObject.Menu_AppendGenericMenuItem(oExpressionMenu.DropDown, "Expression Editor", New EventHandler(AddressOf Menu_ExpressionEditorClick), My.Resources.Resources.Function_x, Nothing, True, False)
    EH_DefinitionObject.Menu_AppendGenericTextItem(oExpressionMenu.DropDown, sExpression, AddressOf Menu_ExpressionItemKeyDown, Nothing, True, 200, True)

    EH_DefinitionObject.Menu_AppendSeparator(iMenu)
  End Sub
  ''' <summary>
  ''' Enter converts the typed text to its display form, writes it back into the box, and stores it.
  ''' Empty text clears the expression. Both keys are marked handled.
  ''' </summary>
  Protected Sub Menu_ExpressionItemKeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Enter, Keys.Return
        Dim sExpression As String = sender.Text
        sExpression = EH_ExpressionSyntaxWriter.RewriteForGraphicInterface(sExpression)
        sender.Text = sExpression
        If (sExpression.Length = 0) Then
          m_sExpression = Nothing
        Else
          m_sExpression = sExpression
        End If
        Me.ExpireSolution(True)
        e.Handled = True
      Case Keys.Escape
        sender.CloseEntireMenuStructure()
        e.Handled = True
    End Select
  End Sub
  ''' <summary>
  ''' Shows the modal expression editor with a sample variable named after the nickname. The
  ''' variable holds the first volatile value, or 1 when there is none.
  ''' </summary>
  Protected Sub Menu_ExpressionEditorClick(ByVal sender As Object, ByVal e As EventArgs)
    Dim oEditor As New EH_ExpressionEditor
    oEditor.PreviewDelegate = AddressOf ExpressionEditorPreviewButtonClicked
    oEditor.Expression = m_sExpression

    Dim dExpressionDefault As Double = 1
    Dim oFriend As EH_Number = m_VolatileData.FirstItem(True)
    If (oFriend IsNot Nothing) Then
      dExpressionDefault = oFriend.Value
    End If

    oEditor.Variables.Add(Me.NickName, New VAR_Double(dExpressionDefault))

    EH_WindowsFormUtil.CenterFormOnCursor(oEditor, True)
    Dim rc As System.Windows.Forms.DialogResult = oEditor.ShowDialog()
    ' Only OK stores the editor's expression, and an empty string is turned into Nothing.
    If (rc = Windows.Forms.DialogResult.OK) Then
      m_sExpression = oEditor.Expression
      If (m_sExpression.Length = 0) Then m_sExpression = Nothing
    End If
    ' The solution expires whether or not OK was pressed.
    Me.ExpireSolution(True)
  End Sub
  ''' <summary>
  ''' Swaps in the preview text for one expire call and then restores the stored expression, so
  ''' previewing leaves m_sExpression as it was.
  ''' </summary>
  Protected Sub ExpressionEditorPreviewButtonClicked(ByVal sExpression As String)
    Dim sPreviousExpression As String = m_sExpression
    m_sExpression = sExpression
    If (m_sExpression.Length = 0) Then m_sExpression = Nothing
    Me.ExpireSolution(True)
    m_sExpression = sPreviousExpression
  End Sub
  ''' <summary>
  ''' The "Set" item's text box is filled with the value's ToString output only when exactly one
  ''' persistent value exists.
  ''' </summary>
  Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
    Dim sText As String = ""
    If (PersistentDataCount = 1) Then sText = PersistentData(0).ToString()
    Dim oBaseMenu As New System.Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", TypeName))
    Dim oTextMenu As ToolStripTextBox = EH_DefinitionObject.Menu_AppendGenericTextItem(oBaseMenu.DropDown, sText, AddressOf Menu_SingleDoubleValueKeyDown, AddressOf Menu_SingleDoubleValueTextChanged, True, 200, True)
    Return oBaseMenu
  End Function
  ''' <summary>
  ''' Colours the text red when a scratch EH_Number proxy fails to parse it. Empty text is shown as
  ''' valid.
  ''' </summary>
  Protected Sub Menu_SingleDoubleValueTextChanged(ByVal sender As EH_MenuTextBoxCollection, ByVal iText As String)
    If (iText.Length = 0) Then
      sender.TextBoxItem.ForeColor = SystemColors.WindowText
    Else
      Dim oTestValue As IEH_GooProxy = New EH_Number(0.0).EmitProxy()
      If (oTestValue.FromString(iText)) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End If
  End Sub
  ''' <summary>
  ''' Enter clears persistent data before parsing. An empty or unparsable box therefore removes
  ''' every persistent value, and a parsed number leaves exactly one.
  ''' </summary>
  Protected Sub Menu_SingleDoubleValueKeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Return, Keys.Enter
        e.Handled = True
        Me.ClearPersistentData()
        Dim sText As String = sender.Text
        If (sText.Length > 0) Then
          Dim oValue As IEH_GooProxy = New EH_Number(0.0).EmitProxy()
          If (oValue.FromString(sText)) Then
            ' A duplicate of the proxy owner is stored, not the scratch instance itself.
            PersistentData.Add(DirectCast(oValue.ProxyOwner, EH_Number).DuplicateNumber())
          End If
        End If
        Me.ExpireSolution(True)

      Case Keys.Escape
        sender.CloseEntireMenuStructure()
    End Select
  End Sub
  ''' <summary>
  ''' Produces the HTML help text, describing NaN results and how input is converted.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim html As New EH_HtmlFormatter(Me)
    html.Title = "Double parameter"
    html.Description = "Represents a list of double-precision floating point values (it has got nothing to do with two of anything). Double parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
    html.ContactURI = "support@vendor.example"
    html.AddRemark("Values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " & _
                   "Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). " & _
                   "<BR> " & ASSERT_Util.lf & _
                   "If the result of an expression is not a valid number, the corresponding data entry will be set to #NaN, but it will not be removed from the data set " & _
                   "in order to avoid list mismaching down the line.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

    html.AddRemark("Double parameters accept data in multiple formats. " & _
                   "When confronted with numeric data (both integer types and floating point types), " & _
                   "an accurate conversion takes place. " & _
                   "When confronted with Strings, a textual evaluation is performed.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

    html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

    Return html.HtmlFormat()
  End Function
  Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{3E8CA6BE-FDA8-4aaf-B5C0-3C54C8BB7312}")
    End Get
  End Property

  ''' <summary>
  ''' Holds the current expression, or Nothing when none is set.
  ''' </summary>
  Dim m_sExpression As String = Nothing
  ''' <summary>
  ''' Writes "ParamExpression" only for a non-empty expression, after the base data, and returns the
  ''' base result.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    Dim rc As Boolean = MyBase.Write(writer)
    If Not String.IsNullOrEmpty(m_sExpression) Then writer.SetString("ParamExpression", m_sExpression)
    Return rc
  End Function
  ''' <summary>
  ''' A missing "ParamExpression" key resets the expression to Nothing, so a reused instance starts
  ''' clean.
  ''' </summary>
  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    Dim rc As Boolean = MyBase.Read(reader)
    If reader.ItemExists("ParamExpression") Then
      m_sExpression = reader.GetString("ParamExpression")
    Else
      m_sExpression = Nothing
    End If
    Return rc
  End Function
End Class

End Namespace
