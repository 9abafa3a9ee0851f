Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Base class for persistent parameters whose collected data can be post-processed by an
  ''' expression. Each item is handed to the expression as the variable x (and under the
  ''' parameter's nickname when that is a valid variable name).
  ''' </summary>
  Public MustInherit Class GH_ExpressionParam(Of T As {Class, IGH_Goo})
    Inherits GH_PersistentParam(Of T)
    Implements IGH_ExpressionParameter

    ''' <summary>
    ''' What happens to collected values outside the allowed range: nothing, a warning, an error,
    ''' or (from Cull on) the value is removed, clamped, wrapped or mirrored into the range.
    ''' </summary>
    Public Enum Validator As Integer
      None = 0
      Warning = 1
      [Error] = 2
      Cull = 3
      Clamp = 4
      Wrap = 5
      Mirror = 6
    End Enum

    Private m_expression As String

#Region "constructors"
    Protected Sub New(nTag As GH_InstanceDescription)
      MyBase.New(nTag)
    End Sub
    Protected Sub New(name As String, nickname As String, description As String, category As String, subcategory As String)
      MyBase.New(name, nickname, description, category, subcategory)
    End Sub
#End Region

#Region "expression"
    ''' <summary>
    ''' Converts an item of this parameter into an expression variant.
    ''' </summary>
    Protected MustOverride Function ConvertT2Var(T As T) As GH_Variant
    ''' <summary>
    ''' Converts the result of an expression back into an item, or Nothing if it cannot be.
    ''' </summary>
    Protected MustOverride Function ConvertVar2T(var As GH_Variant) As T

    Public Property Expression As String Implements IGH_ExpressionParameter.Expression
      Get
        Return m_expression
      End Get
      Set(value As String)
        If String.IsNullOrWhiteSpace(value) Then value = Nothing
        m_expression = value
      End Set
    End Property

    ''' <summary>
    ''' Applies the expression to every collected item. Items for which the expression does not
    ''' yield a value of the right kind become Nothing, so lists keep their length.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
      If String.IsNullOrEmpty(m_expression) Then Return

      Dim useNickName As Boolean = NickName <> "x" AndAlso GH_ExpressionParser.IsValidVariableName(NickName)
      Try
        Dim parser As New GH_ExpressionParser(True)
        parser.CacheSymbols(GH_ExpressionSyntaxWriter.RewriteForEvaluator(m_expression))

        Dim failed As Integer = 0
        For Each branch As List(Of T) In m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            If branch(i) Is Nothing Then Continue For
            Dim var As GH_Variant = ConvertT2Var(branch(i))
            parser.ClearVariables()
            parser.AddVariableEx("x", var)
            If useNickName Then parser.AddVariableEx(NickName, var)
            Dim result As T = ConvertVar2T(parser.Evaluate())
            If result Is Nothing Then failed += 1
            branch(i) = result
          Next
        Next
        If failed > 0 Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, String.Format("Expression did not return a valid {0} for {1} item(s)", TypeName, failed))
        End If
      Catch ex As Exception
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Expression generated an error: {0}", ex.Message))
      End Try
    End Sub

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        If Not String.IsNullOrEmpty(m_expression) Then tags.Add(New GH_StateTag_Expression(m_expression))
        Return tags
      End Get
    End Property

    Public Overrides Sub RemoveEffects()
      MyBase.RemoveEffects()
      m_expression = Nothing
    End Sub
#End Region

#Region "menu"
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      Menu_AppendExpression(menu)
    End Sub

    ''' <summary>
    ''' Appends the expression text box to a parameter menu.
    ''' </summary>
    Protected Sub Menu_AppendExpression(menu As ToolStripDropDown)
      Dim item As New ToolStripMenuItem("Expression")
      item.Image = My.Resources.Res_ContextMenu.Modifier_Expression_16x16
      item.Checked = Not String.IsNullOrEmpty(m_expression)
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, If(m_expression, String.Empty), AddressOf Menu_ExpressionKeyDown, Nothing, True, 200, True)
      menu.Items.Add(item)
    End Sub

    Private Sub Menu_ExpressionKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim text As String = GH_ExpressionSyntaxWriter.RewriteForGraphicInterface(sender.Text)
          sender.Text = text
          e.Handled = True
          RecordUndoEvent("Expression", New GH_ExpressionUndoAction(Me, m_expression))
          Expression = text
          sender.CloseEntireMenuStructure()
          ExpireSolution(True)
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
#End Region

#Region "serialization"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If Not String.IsNullOrEmpty(m_expression) Then writer.SetString("Expression", m_expression)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      m_expression = Nothing
      Dim text As String = Nothing
      If reader.TryGetString("Expression", text) Then Expression = text
      Return MyBase.Read(reader)
    End Function
#End Region
  End Class
End Namespace
