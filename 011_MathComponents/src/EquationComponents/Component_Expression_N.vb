' Evaluates a user-typed expression against a variable number of inputs and outputs a single
' result. The expression text lives in m_expression and its parsed symbol queue is cached in
' m_queue. Each path that changes the text (the Expression setter, the editor preview and Read)
' also clears the queue, so SolveInstance re-parses before evaluating. SolveInstance reads one
' variant per input, binds each to its input's nickname, evaluates the cached queue and reports
' null results or exceptions as runtime messages. Write and Read persist only the expression
' string.
Imports System
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI

Namespace EquationComponents

  Public Class Component_Expression_N
    Inherits GH_Component
    Implements IGH_VarParamComponent

    ''' <summary>
    ''' Nothing means no expression is set, and SolveInstance then produces no output; an empty
    ''' string is treated the same way.
    ''' </summary>
    Protected m_expression As String = Nothing
    ''' <summary>
    ''' Cached parse of m_expression, shared by every iteration and solution until the text changes
    ''' or a document is read.
    ''' </summary>
    Protected m_queue As Queue(Of GH_ParserSymbol)

    Public Sub New()
      MyBase.New("Variable Expression", "Exp", "Expression component with a variable amount of input parameters.", "Math", "Script")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      ' Two inputs are created by default, nicknamed a and b.
      Dim a = New Parameter_ExpressionVariant()
      Dim b = New Parameter_ExpressionVariant()
      pManager.RegisterParam(a, "Variable a", "a", "Input expression variable")
      pManager.RegisterParam(b, "Variable b", "b", "Input expression variable")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Result", "r", "Expression result")
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New ExpressionComponentAttributes(Me)
    End Sub

    Public Function get_IsInputVariable() As Boolean Implements IGH_VarParamComponent.get_IsInputVariable
      ' Allow the user to change the number of input variables.
      Return True
    End Function

    Public Function get_IsOutputVariable() As Boolean Implements IGH_VarParamComponent.get_IsOutputVariable
      ' Make the number of output variables fixed (only one output).
      Return False
    End Function

    ''' <summary>
    ''' Only inputs can be added or removed, which matches the single fixed Result output.
    ''' </summary>
    Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements IGH_VarParamComponent.IsVariableParam
      If e.Side = GH_VarParamSide.Input Then
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Name and description are derived from the nickname, so nickname c yields "Variable c" and
    ''' "Expression input variable c".
    ''' </summary>
    Private Sub FixParameterFields(ByVal param As IGH_Param)
      param.Name = String.Format("Variable {0}", param.NickName)
      param.Description = String.Format("Expression input variable {0}", param.NickName)
    End Sub

    ''' <summary>
    ''' The output side is never variable here, so Nothing is returned for it.
    ''' </summary>
    Function ConstructVariable(ByVal e As GH_VarParamEventArgs) As IGH_Param Implements IGH_VarParamComponent.ConstructVariable
      If e.Side = GH_VarParamSide.Input Then
        'Construct input variable, give it a name.
        Dim P = New MathComponents.EquationComponents.Parameter_ExpressionVariant
        FixParameterFields(P)
        Return P
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Nicknames for newly added inputs come from this character-pattern constructor.
    ''' </summary>
    Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As GH_VariableParameterManager) Implements IGH_VarParamComponent.ManagerConstructed
      'Assign nickname constructor.
      manager.NameConstructor = New GH_CharPatternParamNameConstructor("abcdxyz")
    End Sub

    ''' <summary>
    ''' After inputs are added, removed or renamed, every input's name and description are rebuilt
    ''' from its current nickname.
    ''' </summary>
    Sub ParametersModified(ByVal side As GH_VarParamSide) Implements IGH_VarParamComponent.ParametersModified
      If side = GH_VarParamSide.Input Then
        For Each param In Me.Params.Input
          'Make sure naming is right!
          FixParameterFields(param)
        Next
      End If
    End Sub


    ''' <summary>
    ''' Assumes each input is a Parameter_ExpressionVariant, which is what RegisterInputParams and
    ''' ConstructVariable create.
    ''' </summary>
    Public Function VariantInputParameters() As List(Of Parameter_ExpressionVariant)
      Dim list As New List(Of Parameter_ExpressionVariant)
      For Each param In Me.Params.Input
        list.Add(param)
      Next
      Return list
    End Function

    ''' <summary>
    ''' Gets or sets the binding expression. The expression is interpreted without a geometry context.
    ''' </summary>
    Public Property Expression As String
      Get
        Return m_expression
      End Get
      Set(ByVal value As String)
        ' Assigning Nothing when no expression is set stores Nothing and keeps the cache. An
        ' unchanged value also keeps it. Any real change discards the queue so the next solve
        ' re-parses the text.
        If value Is Nothing AndAlso String.IsNullOrEmpty(m_expression) Then
          m_expression = Nothing
          Return
        End If
        If m_expression = value Then
          Return
        End If
        m_expression = value
        m_queue = Nothing
      End Set
    End Property

    ''' <summary>
    ''' Seeds the editor with the first value of each input, or an empty GH_Variant when there is no
    ''' data, so its preview works on real values. The solution is expired even if the dialog is
    ''' cancelled.
    ''' </summary>
    Public Sub DisplayExpressionEditor()
      Dim editor As New GH_ExpressionEditor
      editor.PreviewDelegate = New GH_ExpressionEditor.GH_PreviewExpression(AddressOf Me.ExpressionEditorPreviewButtonClicked)

      Dim variantInputs As List(Of Parameter_ExpressionVariant) = Me.VariantInputParameters
      If variantInputs IsNot Nothing Then
        For Each pVar As Parameter_ExpressionVariant In variantInputs
          Dim value As GH_ParserVariantType = DirectCast(pVar.VolatileData, GH_Structure(Of GH_ParserVariantType)).FirstItem(True)

          If value Is Nothing Then
            editor.Variables.Add(pVar.NickName, New GH_Variant)
          Else
            editor.Variables.Add(pVar.NickName, value.Value)
          End If
        Next
      End If
      editor.Expression = m_expression
      GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
      Dim rc As DialogResult = editor.ShowDialog()
      If rc = DialogResult.OK Then
        Expression = editor.Expression
      End If
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Stores a trial expression with an empty queue, so it is parsed fresh, and expires the
    ''' solution. It then restores the committed text and cached queue, so previewing never changes
    ''' the saved expression.
    ''' </summary>
    Protected Sub ExpressionEditorPreviewButtonClicked(ByVal sExpression As String)
      Dim backup As String = m_expression
      Dim backupQueue As Queue(Of GH_ParserSymbol) = m_queue
      m_expression = sExpression
      m_queue = Nothing
      ' An empty trial becomes Nothing, so the preview solve produces no output.
      If m_expression.Length = 0 Then
        m_expression = Nothing
      End If

      ExpireSolution(True)

      m_expression = backup
      m_queue = backupQueue
    End Sub

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' The bold menu item is the entry point to the expression editor.
      Dim editItem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Edit Expression…", New EventHandler(AddressOf Me.Menu_EditClicked))
      editItem.Font = New Font(editItem.Font, FontStyle.Bold)
    End Sub

    Private Sub Menu_EditClicked(ByVal sender As Object, ByVal e As EventArgs)
      DisplayExpressionEditor()
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      If String.IsNullOrEmpty(m_expression) Then
        Exit Sub
      End If

      ' Checks nicknames on the first iteration only, so each invalid name is reported once per
      ' solution rather than once per data item.
      If DA.Iteration = 0 Then
        For Each p In Params.Input
          If Not GH_ExpressionParser.IsValidVariableName(p.NickName) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Parameter name {0} is not a valid expression syntax variable name", p.NickName))
          End If
        Next
      End If

      'Read the input variant. If no variant is set, a new one is generated
      Dim variantInList As New List(Of GH_Variant)
      Dim i As Integer
      For i = 0 To Params.Input.Count - 1
        Dim [variant] As GH_Variant = Nothing
        DA.GetData(i, [variant])
        ' A missing input becomes an empty variant, which keeps variantInList index-aligned with
        ' Params.Input for the binding loop below.
        If [variant] Is Nothing Then [variant] = New GH_Variant
        variantInList.Add([variant])
      Next

      'Create a new parser instance
      Dim parser As New GH_ExpressionParser


      ' Parses only when no cached queue exists. The text is passed through RewriteAll before its
      ' symbols are cached.
      If m_queue Is Nothing Then

        Dim rewrittenExpression As String = GH_ExpressionSyntaxWriter.RewriteAll(m_expression)

        parser.CacheSymbols(rewrittenExpression)
        m_queue = parser.CachedSymbols

      End If

      Try
        'Add the variables to the parser instance
        For i = 0 To Params.Input.Count - 1
          ' Each variable is bound under its input's nickname, so the expression refers to inputs
          ' by those names.
          parser.AddVariableEx(Params.Input(i).NickName, variantInList(i))
        Next

        'Evaluate the expression using symbols.
        Dim evalResult As GH_Variant = parser.Evaluate(m_queue)

        ' A null result yields an empty output and a warning listing the inputs. For inputs 2 and
        ' 3 the loop builds " 2, 3," and TrimEnd leaves " 2, 3".
        If evalResult.Type = GH_VariantType.Null Then
          'By returning Null from an expression, it is permitted to escape a branch structure without returning a value.
          'Assemble the input string
          Dim sInput As String = ""
          For Each [variant] In variantInList
            sInput &= String.Format(" {0},", [variant].ToString)
          Next
          sInput = sInput.TrimEnd(",".ToCharArray)

          DA.SetData(0, Nothing)
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Equation failed to return a value for: {0}", sInput))
          Exit Sub
        End If


        'Everything went well. Set the output data.
        DA.SetData(0, evalResult.ToGoo)
      Catch ex As Exception
        ' Any exception while binding or evaluating becomes an error message with the same input
        ' list, and no output is set for this iteration.
        Dim sInput As String = ""
        For Each [variant] In variantInList
          sInput &= String.Format(" {0},", [variant].ToString)
        Next
        sInput = sInput.TrimEnd(",".ToCharArray)

        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Expression generated an error for ({0}): {1}", sInput, ex.Message))
      End Try
    End Sub

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Resources.Default_24x24_FN
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' This fixed GUID identifies the component type when documents are saved and loaded.
        Return New Guid("{EF4EAD41-6762-4adf-8A20-12B973BDF008}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim sExpression As String = m_expression
      ' Nothing is written as an empty string so the Expression key is always present, and
      ' SolveInstance treats empty like Nothing.
      If sExpression Is Nothing Then sExpression = String.Empty
      writer.SetString("Expression", sExpression)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' State is reset before reading, so a file without the Expression key leaves no expression,
      ' and the cleared queue forces a re-parse of any loaded text.
      m_expression = Nothing
      m_queue = Nothing
      If reader.ItemExists("Expression") Then
        m_expression = reader.GetString("Expression")
      End If
      Return MyBase.Read(reader)
    End Function

  End Class
End Namespace
