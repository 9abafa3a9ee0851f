' Defines an integer parameter that keeps persistent EH_Integer values and can run each incoming
' value through a user expression. Values can come from command-line prompts, from a one-value
' text box in the parameter menu, or from upstream data. OnVolatileDataCollected rewrites
' collected values in place whenever m_sExpression is set, binding each value under the
' parameter's nickname. The menu text box, the expression editor and its preview all change
' m_sExpression and then expire the solution so the values are evaluated again. Write and Read
' store the expression with the rest of the parameter.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Expressions
Imports RMA.Rhino

Namespace Grasshopper.Kernel.Parameters
''' <summary>
''' Represents a List of Integer values
''' </summary>
Public Class Param_Integer
  Inherits EH_PersistentParam(Of EH_Integer)

  ''' <summary>
  ''' The nickname set here is also the variable name that expressions use to refer to each value,
  ''' so renaming the parameter changes what an expression must be written against.
  ''' </summary>
  Public Sub New()
    MyBase.New(New EH_InstanceDescription("Integer", "Int", "Represents a list of Integer numbers", "Params", "Primitive"), False)
  End Sub

  Protected Overrides Function InstantiateT() As EH_Integer
    Return New EH_Integer()
  End Function
  ''' <summary>
  ''' Asks for one integer on the command line. If the caller passed Nothing, a new EH_Integer is
  ''' handed back through the ByRef argument; otherwise the existing instance is changed in place.
  ''' Any result other than a number, such as Escape, returns cancel and leaves value untouched.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As EH_Integer) As IRhinoCommand.result
    Dim gx As New MRhinoGetInteger
    gx.SetCommandPrompt("New Integer value")
    Dim rc As IRhinoGet.result = gx.GetInteger()
    If (rc = IRhinoGet.result.number) Then
      If (value Is Nothing) Then
        value = New EH_Integer(gx.Number())
      Else
        value.Value = gx.Number()
      End If
      Return IRhinoCommand.result.success
    End If
    Return IRhinoCommand.result.cancel
  End Function
  ''' <summary>
  ''' Keeps prompting until Enter or a non-number answer. Each number is appended to the caller's
  ''' list as soon as it is typed, so a later cancel still leaves the earlier entries in that list.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByVal value As List(Of EH_Integer)) As IRhinoCommand.result
    Dim gx As New MRhinoGetInteger()
    gx.AcceptNothing(True)
    Dim i As Integer = 0
    Do
      i += 1
      ' The first prompt does not offer Enter-to-accept, because accepting with nothing entered is
      ' treated as a cancel below.
      If (i = 1) Then
        gx.SetCommandPrompt("Specify first Integer value")
      Else
        gx.SetCommandPrompt(String.Format("Specify Integer value #{0} or press Enter to accept", i))
      End If

      Select Case gx.GetNumber()
        Case IRhinoGet.result.number
          value.Add(New EH_Integer(gx.Number))
        Case IRhinoGet.result.nothing
          ' i counts prompts, not values. Enter at i = 1 means no value was given and returns
          ' cancel. Enter at i = 3 accepts the two values already added.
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
  ''' Post-processes the collected volatile data with the current expression. Values are replaced
  ''' inside their own branch lists, so every list keeps its length and item order. Nothing happens
  ''' when no expression is set.
  ''' </summary>
  Protected Overrides Sub OnVolatileDataCollected()
    If (String.IsNullOrEmpty(m_sExpression)) Then
      Return
    End If
    ' The nickname is bound as the expression variable below, so a name the parser cannot accept
    ' stops the whole pass with an error message.
    If (Not EH_ExpressionParser.IsValidVariableName(Me.NickName)) Then
      Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Parameter name does not conform to expression syntax variable naming rules. If you want to use Expressions in this parameter you'll have to change the name.")
      Return
    End If

    Try
      Dim sEvaluator As String = EH_ExpressionSyntaxWriter.RewriteForEvaluator(m_sExpression)
      Dim oParser As New EH_ExpressionParser
      ' The expression is rewritten and its symbols are cached once per pass. After that, only the
      ' variable binding changes from item to item.
      oParser.CacheSymbols(sEvaluator)

      Dim iCurrent As Integer
      Dim oValue As IEH_ParserVariant
      For Each oBranch As List(Of EH_Integer) In m_VolatileData.Branches
        For iCurrent = 0 To (oBranch.Count - 1)
          ' Null entries stay in place as Nothing so the branch keeps its length.
          If (oBranch(iCurrent) Is Nothing) Then Continue For

          ' Variables are cleared for each item so only the current value is bound under the
          ' nickname.
          oParser.ClearVariables()
          oParser.AddVariable(Me.NickName, oBranch(iCurrent).Value)
          oValue = oParser.Evaluate()

          ' An integer result is taken as is. Other numeric results go through a Double and are
          ' clamped to the Int32 range first, so for example 3E10 becomes Integer.MaxValue instead
          ' of overflowing.
          If (oValue.VariantType = EH_VariantType.Integer) Then
            oBranch(iCurrent) = New EH_Integer(CType(oValue, VAR_Integer).Value)
          ElseIf (oValue.IsNumeric) Then
            Dim dValue As Double
            dValue = oValue.VariantToDouble()

            If (dValue < Integer.MinValue) Then
              oBranch(iCurrent) = New EH_Integer(Integer.MinValue)
            ElseIf (dValue > Integer.MaxValue) Then
              oBranch(iCurrent) = New EH_Integer(Integer.MaxValue)
            Else
              ' Convert.ToInt32 rounds to the nearest integer and sends ties to the even
              ' neighbour: 2.5 gives 2, 3.5 gives 4, and -3.7 gives -4.
              oBranch(iCurrent) = New EH_Integer(Convert.ToInt32(dValue))
            End If
          Else
            ' A non-numeric result adds a warning, and that item's existing object is set to 0
            ' rather than removed, so list lengths downstream stay matched.
            Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Warning, String.Format("Expression did not return a numeric value for: {0}", oBranch(iCurrent)))
            oBranch(iCurrent).Value = 0
          End If
        Next
      Next
    Catch ex As Exception
      ' An exception ends the pass at the failing item. Items already processed keep their new
      ' values and the rest stay as collected.
      AddRuntimeMessage(EH_RuntimeMessageLevel.Error, String.Format("Expression generated an error: {0}", ex.Message))
    End Try
  End Sub

  Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Resources.Default_24x24_IntegerParameter
    End Get
  End Property

  ''' <summary>
  ''' Input parameters get an Expression submenu with an editor entry and an inline text box. Output
  ''' parameters stop after the base items.
  ''' </summary>
  Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
    MyBase.Menu_AppendDerivedItems(iMenu)

    If (Kind(False) = EH_ParamKind.output) Then Return
    EH_DefinitionObject.Menu_AppendSeparator(iMenu)

    Dim sExpression As String = m_sExpression
    ' The text box is given an empty string instead of Nothing when no expression is set.
    If (sExpression Is Nothing) Then sExpression = ""
    Dim oExpressionMenu As ToolStripMenuItem
    oExpressionMenu = EH_DefinitionObject.Menu_AppendGenericMenuItem(iMenu, "Expression", Nothing, Nothing, Nothing, True, False)

    EH_DefinitionObject.Menu_AppendGenericMenuItem(oExpressionMenu.DropDown, "Expression Editor", New EventHandler(AddressOf Menu_ExpressionEditorClick), My.Resources.Resources.Function_N, Nothing, True, False)
    EH_DefinitionObject.Menu_AppendGenericTextItem(oExpressionMenu.DropDown, sExpression, AddressOf Menu_ExpressionItemKeyDown, Nothing, True, 200, True)

    EH_DefinitionObject.Menu_AppendSeparator(iMenu)
  End Sub
  ''' <summary>
  ''' Enter commits the typed text, and an empty box clears the expression by setting it to Nothing.
  ''' Escape closes the menu without changing anything.
  ''' </summary>
  Protected Sub Menu_ExpressionItemKeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Enter, Keys.Return
        e.Handled = True
        Dim sExpression As String = sender.Text
        If (sExpression.Length = 0) Then
          m_sExpression = Nothing
        Else
          m_sExpression = sExpression
        End If
        ' Expiring the solution makes OnVolatileDataCollected run again with the new expression.
        Me.ExpireSolution(True)
      Case Keys.Escape
        sender.CloseEntireMenuStructure()
    End Select
  End Sub
  ''' <summary>
  ''' Opens the expression editor modally. The editor gets a sample variable named after the
  ''' nickname, seeded from the first volatile value so it can show a preview result.
  ''' </summary>
  Protected Sub Menu_ExpressionEditorClick(ByVal sender As Object, ByVal e As EventArgs)
    Dim oEditor As New EH_ExpressionEditor
    oEditor.PreviewDelegate = AddressOf ExpressionEditorPreviewButtonClicked
    oEditor.Expression = m_sExpression

    ' When there is no volatile data, the sample variable falls back to 1.
    Dim iExpressionDefault As Integer = 1
    Dim oFriend As EH_Integer = m_VolatileData.FirstItem(True)
    If (oFriend IsNot Nothing) Then
      iExpressionDefault = oFriend.Value
    End If

    oEditor.Variables.Add(Me.NickName, New VAR_Integer(iExpressionDefault))
    EH_WindowsFormUtil.CenterFormOnCursor(oEditor, True)
    Dim rc As System.Windows.Forms.DialogResult = oEditor.ShowDialog()
    ' Only OK stores the editor text, and an empty result clears the expression.
    If (rc = Windows.Forms.DialogResult.OK) Then
      m_sExpression = oEditor.txtExpression.Text
      If (m_sExpression.Length = 0) Then m_sExpression = Nothing
    End If
    ' Runs whatever the dialog result was.
    Me.ExpireSolution(True)
  End Sub
  ''' <summary>
  ''' Applies the editor's text only for the duration of one expire call, then puts the stored
  ''' expression back, so previewing on its own never replaces it.
  ''' </summary>
  Protected Sub ExpressionEditorPreviewButtonClicked(ByVal sExpression As String)
    Dim sPreviousExpression As String = m_sExpression
    m_sExpression = sExpression
    If (m_sExpression.Length = 0) Then m_sExpression = Nothing
    Me.ExpireSolution(True)
    m_sExpression = sPreviousExpression
  End Sub
  ''' <summary>
  ''' Builds the "Set" menu item with a text box. The box is filled with the formatted value only
  ''' when exactly one persistent value exists, and is empty otherwise.
  ''' </summary>
  Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
    Dim sText As String = ""
    If (PersistentDataCount = 1) Then sText = Me.Format(PersistentData(0))
    Dim oBaseMenu As New System.Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", TypeName))
    Dim oTextMenu As ToolStripTextBox = EH_DefinitionObject.Menu_AppendGenericTextItem(oBaseMenu.DropDown, sText, AddressOf Menu_SingleIntegerValueKeyDown, AddressOf Menu_SingleIntegerValueTextChanged, True, 200, True)
    Return oBaseMenu
  End Function
  ''' <summary>
  ''' Turns the text red when a scratch EH_Integer proxy cannot parse it. An empty box counts as
  ''' valid.
  ''' </summary>
  Protected Sub Menu_SingleIntegerValueTextChanged(ByVal sender As EH_MenuTextBoxCollection, ByVal iText As String)
    If (iText.Length = 0) Then
      sender.TextBoxItem.ForeColor = SystemColors.WindowText
    Else
      Dim oTestValue As IEH_GooProxy = New EH_Integer(0).EmitProxy()
      If (oTestValue.FromString(iText)) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End If
  End Sub
  ''' <summary>
  ''' Enter always clears persistent data first. Empty or unparsable text therefore leaves the
  ''' parameter with no persistent value, and parsed text leaves exactly one.
  ''' </summary>
  Protected Sub Menu_SingleIntegerValueKeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Return, Keys.Enter
        e.Handled = True
        Me.ClearPersistentData()
        Dim sText As String = sender.Text
        If (sText.Length > 0) Then
          Dim oValue As IEH_GooProxy = New EH_Integer(0).EmitProxy()
          If (oValue.FromString(sText)) Then
            ' A fresh EH_Integer is built from the parsed value, so the scratch proxy's owner is
            ' never stored.
            PersistentData.Add(New EH_Integer(DirectCast(oValue.ProxyOwner, EH_Integer).Value))
          End If
        End If
        Me.ExpireSolution(True)

      Case Keys.Escape
        sender.CloseEntireMenuStructure()
    End Select
  End Sub
  ''' <summary>
  ''' Builds the HTML help page from a title, a description and remark blocks, including how
  ''' expressions and conversions behave.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim html As New EH_HtmlFormatter(Me)
    html.Title = "Integer parameter"
    html.Description = "Represents a list of Integer numeric values. Integer parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
    html.ContactURI = "support@vendor.example"
    html.AddRemark("Integer values that pass through this parameter can be post-processed by any expression by setting a custom expression string in the parameter menu. " & _
                   "Note that expressions can result in invalid numbers (Logarithms and Square roots of negative numbers for example). " & _
                   "<BR> " & ASSERT_Util.lf & _
                   "If the result of an expression is not a valid number, the corresponding data entry will be set to zero and a warning will be added to the parameter. The value will not be removed from the data set " & _
                   "in order to avoid list mismaching down the line.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

    html.AddRemark("Integer parameters accept data in multiple formats. " & _
                   "When confronted with numeric data (both integer types and floating point types) a rounding conversion takes place. " & _
                   "When confronted with Strings, a textual evaluation is performed. " & _
                   "All floating point input is rounded to the nearest integer value.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

    html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)


    Return html.HtmlFormat()
  End Function
  Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{2E3AB970-8545-46bb-836C-1C11E5610BCE}")
    End Get
  End Property

  ''' <summary>
  ''' Holds the current expression text. Nothing means no expression, and the menu and editor
  ''' handlers store Nothing instead of an empty string.
  ''' </summary>
  Dim m_sExpression As String = Nothing
  ''' <summary>
  ''' The expression is added under "ParamExpression" only when it is non-empty, after the base data
  ''' is written. The base result is returned.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    Dim rc As Boolean = MyBase.Write(writer)
    If Not String.IsNullOrEmpty(m_sExpression) Then writer.SetString("ParamExpression", m_sExpression)
    Return rc
  End Function
  ''' <summary>
  ''' When the "ParamExpression" key is absent, the field is reset to Nothing, so reading into an
  ''' existing instance does not keep an older expression.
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
