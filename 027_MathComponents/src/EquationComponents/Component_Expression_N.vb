' Provides a Grasshopper component that evaluates a stored expression text against a
' user-adjustable list of variable inputs and writes the value to a single result output. The
' expression is edited in a modal editor, opened by double-clicking the component or from its
' context menu. Committing a new text through the Expression property clears the cached symbol
' queue, so the next solve parses it again. SolveInstance reads one value per input, binds each
' value to that input's nickname and evaluates the cached queue. Failures are reported as runtime
' messages instead of being thrown. The text is saved under the "Expression" key, and reading it
' back also drops the cached queue.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace EquationComponents

  ''' <summary>
  ''' Canvas attributes that make a double-click on the component body open its expression editor.
  ''' </summary>
  Public Class ExpressionComponentAttributes
    Inherits Grasshopper.Kernel.Attributes.GH_ComponentAttributes
    Public Sub New(ByVal comp As Component_Expression_N)
      MyBase.New(comp)
    End Sub
    ''' <summary>
    ''' Only clicks inside the component bounds are handled; returning Ignore otherwise leaves the
    ''' event to other canvas objects.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
      If Bounds.Contains(e.CanvasLocation) Then
        ' The constructor only accepts a Component_Expression_N, so this cast matches the owner
        ' passed in there.
        CType(Me.Owner, Component_Expression_N).DisplayExpressionEditor()
        Return GH_ObjectResponse.Handled
      End If
      Return GH_ObjectResponse.Ignore
    End Function
  End Class

  Public Class Component_Expression_N
    Inherits Grasshopper.Kernel.GH_Component
    Implements IGH_VarParamComponent

    Sub New()
      MyBase.New("Variable Expression", "Exp", "Expression component with a variable amount of input parameters.", "Math", "Script")
    End Sub

    ''' <summary>
    ''' Starts with two variable inputs, a and b; more are added through the variable-parameter
    ''' members below.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      Dim pa As New Parameter_ExpressionVariant()
      Dim pb As New Parameter_ExpressionVariant()
      pManager.RegisterParam(pa, "Variable a", "a", "Input expression variable", GH_ParamAccess.item)
      pManager.RegisterParam(pb, "Variable b", "b", "Input expression variable", GH_ParamAccess.item)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Result", "r", "Expression result")
    End Sub

    ''' <summary>
    ''' Replaces the default attributes so that a double-click opens the editor.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      MyBase.m_attributes = New ExpressionComponentAttributes(Me)
    End Sub

    ''' <summary>
    ''' Inputs can be added or removed by the user, while the single result output is fixed.
    ''' </summary>
    Public ReadOnly Property IsInputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsInputVariable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property IsOutputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsOutputVariable
      Get
        Return False
      End Get
    End Property
    Public Function IsVariableParam(ByVal e As Grasshopper.Kernel.GH_VarParamEventArgs) As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsVariableParam
      If e.Side = Grasshopper.Kernel.GH_VarParamSide.[Input] Then
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Builds the display name and description from the nickname, so an input nicknamed c becomes
    ''' "Variable c".
    ''' </summary>
    Private Sub FixParameterFields(ByVal param As Grasshopper.Kernel.IGH_Param)
      param.Name = String.Format("Variable {0}", param.NickName)
      param.Description = String.Format("Expression input variable {0}", param.NickName)
    End Sub

    ''' <summary>
    ''' Creates the new input when the user adds a variable; the output side returns Nothing, and
    ''' IsVariableParam already excludes that side.
    ''' </summary>
    Public Function ConstructVariable(ByVal e As Grasshopper.Kernel.GH_VarParamEventArgs) As Grasshopper.Kernel.IGH_Param Implements Grasshopper.Kernel.IGH_VarParamComponent.ConstructVariable
      If (e.Side = Grasshopper.Kernel.GH_VarParamSide.[Input]) Then
        Dim variable As New Parameter_ExpressionVariant()
        FixParameterFields(variable)
        Return variable
      End If
      Return Nothing
    End Function
    Public Sub ManagerConstructed(ByVal side As Grasshopper.Kernel.GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements Grasshopper.Kernel.IGH_VarParamComponent.ManagerConstructed
      ' New inputs get nicknames drawn from the character pattern abcdxyz.
      manager.NameConstructor = New GH_CharPatternParamNameConstructor("abcdxyz")
    End Sub
    ''' <summary>
    ''' After inputs change, the name and description of every input are rebuilt from its current
    ''' nickname.
    ''' </summary>
    Public Sub ParametersModified(ByVal side As Grasshopper.Kernel.GH_VarParamSide) Implements Grasshopper.Kernel.IGH_VarParamComponent.ParametersModified
      If side = Grasshopper.Kernel.GH_VarParamSide.[Input] Then
        For Each param As Grasshopper.Kernel.IGH_Param In Params.Input
          FixParameterFields(param)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Returns the inputs in order. CType throws if an input is not a Parameter_ExpressionVariant,
    ''' so every input must be created as that type, as RegisterInputParams and ConstructVariable
    ''' do.
    ''' </summary>
    Public Function VariantInputParameters() As List(Of Parameter_ExpressionVariant)
      Dim variables As New List(Of Parameter_ExpressionVariant)()
      For Each param As Grasshopper.Kernel.IGH_Param In Params.Input
        variables.Add(CType(param, Parameter_ExpressionVariant))
      Next
      Return variables
    End Function

    ' The expression property caches the expression value.
    Protected m_expression As String = Nothing
    ''' <summary>
    ''' Setting a different text throws away the cached symbol queue, so SolveInstance parses the
    ''' new text on its next run.
    ''' </summary>
    Public Property Expression() As String
      Get
        Return m_expression
      End Get
      Set(ByVal value As String)
        ' Nothing and empty are treated alike when no expression is set: the field is normalised
        ' to Nothing and the queue is left alone.
        If value Is Nothing AndAlso String.IsNullOrEmpty(m_expression) Then
          m_expression = Nothing
          Return
        End If
        ' VB string equality treats Nothing and the empty string as equal, so an unchanged text
        ' keeps the existing queue.
        If (m_expression = value) Then
          Return
        End If

        ' Change expression
        m_expression = value
        m_queue = Nothing
      End Set
    End Property


    ''' <summary>
    ''' Opens a modal editor seeded with the current expression and with each input's first value
    ''' under its nickname, and commits the edited text only when the dialog returns OK.
    ''' </summary>
    Public Sub DisplayExpressionEditor()

      ' Create expression editor form
      Dim editor As New Grasshopper.GUI.GH_ExpressionEditor()
      ' The preview button calls back into ExpressionEditorPreviewButtonClicked, which solves with
      ' the draft text without committing it.
      editor.PreviewDelegate = New GH_ExpressionEditor.GH_PreviewExpression(AddressOf ExpressionEditorPreviewButtonClicked)

      ' Prime variable symbol table
      Dim variables As List(Of Parameter_ExpressionVariant) = VariantInputParameters()
      If (variables IsNot Nothing) Then
        For Each param As Parameter_ExpressionVariant In variables
          ' DirectCast expects each input's volatile data to be a GH_Structure of
          ' GH_ParserVariantType. An input with no value gets an empty GH_Variant, so the editor
          ' still knows the variable.
          Dim val As GH_ParserVariantType = DirectCast(param.VolatileData, Grasshopper.Kernel.Data.GH_Structure(Of GH_ParserVariantType)).FirstItem(True)
          If (val Is Nothing) Then
            editor.Variables.Add(param.NickName, New Grasshopper.Kernel.Expressions.GH_Variant())
          Else
            editor.Variables.Add(param.NickName, val.Value)
          End If
        Next
      End If

      ' Set initial expression
      editor.Expression = m_expression

      ' Display form
      Grasshopper.GUI.GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
      Dim rc As DialogResult = editor.ShowDialog()

      ' Handle form result
      If (rc = DialogResult.OK) Then
        Me.Expression = editor.Expression
      End If

      ' Expiring even on Cancel recomputes the outputs with the committed expression, replacing
      ' any results left over from a preview.
      Me.ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Swaps in the draft text with an empty queue and forces a recompute so the outputs show the
    ''' draft's result. It then restores the saved text and queue, leaving the committed state
    ''' unchanged.
    ''' </summary>
    Protected Sub ExpressionEditorPreviewButtonClicked(ByVal sExpression As String)
      Dim tempExpression As String = m_expression
      Dim tempQueue As Queue(Of Grasshopper.Kernel.Expressions.GH_ParserSymbol) = m_queue

      m_expression = sExpression
      m_queue = Nothing
      ' An empty draft becomes Nothing, so SolveInstance returns early and the preview produces no
      ' result.
      If (m_expression.Length = 0) Then
        m_expression = Nothing
      End If

      ' Trigger solution
      ExpireSolution(True)

      ' Return to regular solution
      m_expression = tempExpression
      m_queue = tempQueue
    End Sub

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      Dim item As ToolStripMenuItem = Grasshopper.Kernel.GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Edit Expression…", New System.EventHandler(AddressOf Menu_EditClicked), Nothing, Nothing, True, False)
      item.Font = Grasshopper.Kernel.GH_FontServer.NewFont(item.Font, FontStyle.Bold)
    End Sub
    Private Sub Menu_EditClicked(ByVal sender As Object, ByVal e As EventArgs)
      DisplayExpressionEditor()
    End Sub

    ''' <summary>
    ''' Holds the parsed symbols of m_expression. They are built lazily in SolveInstance and reused
    ''' across iterations and solutions until the text changes or the document is read.
    ''' </summary>
    Protected m_queue As Queue(Of Grasshopper.Kernel.Expressions.GH_ParserSymbol)
    ''' <summary>
    ''' Runs once per data iteration: it gathers one value per input, binds each under its nickname,
    ''' evaluates the cached queue and writes the result to output 0.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      ' With no expression the output is left unset.
      If (String.IsNullOrEmpty(m_expression)) Then Return

      ' Warn user against dangerous symbol names
      If (DA.Iteration = 0) Then
        For Each param As Grasshopper.Kernel.IGH_Param In Params.Input
          If Not GH_ExpressionParser.IsValidVariableName(param.NickName) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Parameter name {0} is not a valid expression syntax variable name", param.NickName))
          End If
        Next
      End If

      ' Collect data
      Dim values As List(Of Grasshopper.Kernel.Expressions.GH_Variant) = New List(Of Grasshopper.Kernel.Expressions.GH_Variant)()
      For i As Integer = 0 To Params.Input.Count - 1
        Dim value As Grasshopper.Kernel.Expressions.GH_Variant = Nothing
        DA.GetData(i, value)
        ' A missing input becomes an empty GH_Variant, which keeps values aligned by index with
        ' Params.Input.
        If value Is Nothing Then
          value = New Grasshopper.Kernel.Expressions.GH_Variant()
        End If
        values.Add(value)
      Next

      Dim parser As New Grasshopper.Kernel.Expressions.GH_ExpressionParser()
      ' Get the symbol queue
      If (m_queue Is Nothing) Then
        Dim all As String = Grasshopper.Kernel.Expressions.GH_ExpressionSyntaxWriter.RewriteAll(m_expression)
        parser.CacheSymbols(all)
        m_queue = parser.CachedSymbols()
      End If

      ' Evaluate expression
      Try
        ' Variables are bound by input nickname, so the expression refers to inputs by nickname;
        ' values(iInput) lines up because values was filled in the same input order.
        For iInput As Integer = 0 To Params.Input.Count - 1
          parser.AddVariableEx(Params.Input(iInput).NickName, values(iInput))
        Next
        Dim val As Grasshopper.Kernel.Expressions.GH_Variant = parser.Evaluate(m_queue)
        ' A null result clears the output and adds a Remark listing the inputs; for inputs 1 and 2
        ' the text " 1, 2," is trimmed to " 1, 2".
        If (val.Type = Grasshopper.Kernel.Expressions.GH_VariantType.[null]) Then
          Dim args As String = ""
          For Each element As Grasshopper.Kernel.Expressions.GH_Variant In values
            args += String.Format(" {0},", element.ToString())
          Next
          args = args.TrimEnd(",".ToCharArray())
          DA.SetData(0, Nothing)
          AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, String.Format("Equation failed to return a value for: {0}", args))
          Return
        End If
        DA.SetData(0, val.ToGoo())

      Catch ex As Exception
        ' On an exception no output is set for this iteration; the warning carries the input
        ' values and the exception message.
        Dim args As String = ""
        For Each element As Grasshopper.Kernel.Expressions.GH_Variant In values
          args += String.Format(" {0},", element.ToString())
        Next
        args = args.TrimEnd(",".ToCharArray())
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Expression generated an error for ({0}): {1}", args, ex.Message))
      End Try

    End Sub


    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_FN
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{EF4EAD41-6762-4adf-8A20-12B973BDF008}")
      End Get
    End Property

    ''' <summary>
    ''' Nothing is saved as an empty string. Read restores it as an empty string, which
    ''' SolveInstance treats the same as no expression.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim exprText As String = m_expression
      If (exprText Is Nothing) Then
        exprText = String.Empty
      End If
      writer.SetString("Expression", exprText)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Both fields are cleared first, so a file without the Expression key leaves no expression,
      ' and a queue from the previous text is never evaluated.
      m_expression = Nothing
      m_queue = Nothing
      If (reader.ItemExists("Expression")) Then
        m_expression = reader.GetString("Expression")
      End If
      Return MyBase.Read(reader)
    End Function

  End Class
End Namespace
