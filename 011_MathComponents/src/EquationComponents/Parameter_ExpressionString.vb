Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Namespace EquationComponents
  ''' <summary>
  ''' The expression input of the F(x...) components: a text parameter whose stored text is the
  ''' expression, edited in the expression editor on a double-click of the component.
  ''' </summary>
  Public Class Parameter_ExpressionString
    Inherits GH_PersistentParam(Of GH_String)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Expression", "F", "Expression to solve", "Params", "Primitive"))
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ExpressionParameter
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{3A9E5D47-0C2B-4E8F-A6D1-7F4B2C9E8A13}")
      End Get
    End Property

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The stored expression: the first item of the persistent data, or Nothing.
    ''' </summary>
    Public ReadOnly Property Expression() As String
      Get
        Dim item As GH_String = PersistentData.FirstItem(True)
        If item Is Nothing Then Return Nothing
        Return item.Value
      End Get
    End Property

    ''' <summary>
    ''' Shows the expression editor on the stored expression. OK stores the edited text and
    ''' expires the solution; Preview solves once with the text in the editor.
    ''' </summary>
    Public Sub DisplayExpressionEditor()
      Dim editor As New Grasshopper.GUI.GH_ExpressionEditor()
      editor.PreviewDelegate = New Grasshopper.GUI.GH_ExpressionEditor.GH_PreviewExpression(AddressOf PreviewExpression)
      editor.Expression = Expression

      Grasshopper.GUI.GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
      Dim stored As String = Expression
      If editor.ShowDialog() = DialogResult.OK Then stored = editor.Expression
      SetExpression(stored)
    End Sub

    Private Sub PreviewExpression(ByVal expression As String)
      SetExpression(expression)
    End Sub

    Private Sub SetExpression(ByVal expression As String)
      PersistentData.Clear()
      If Not String.IsNullOrEmpty(expression) Then SetPersistentData(New GH_String(expression))
      ExpireSolution(True)
    End Sub
  End Class
End Namespace
