Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' One entry of a value list: a display name and an expression that gives its value.
  ''' </summary>
  Public Class GH_ValueListItem
    Private m_name As String
    Private m_expression As String
    Private m_value As IGH_Goo
    Private m_valueValid As Boolean

    Public Sub New()
      Me.New(String.Empty, String.Empty)
    End Sub
    Public Sub New(name As String, expression As String)
      m_name = name
      m_expression = expression
    End Sub

    ''' <summary>
    ''' Gets or sets the name shown in the list.
    ''' </summary>
    Public Property Name As String
      Get
        Return m_name
      End Get
      Set(value As String)
        m_name = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the expression; its result is the value of the item.
    ''' </summary>
    Public Property Expression As String
      Get
        Return m_expression
      End Get
      Set(value As String)
        m_expression = value
        ExpireValue()
      End Set
    End Property

    Public Property Selected As Boolean

    ''' <summary>
    ''' Gets the value of the item, the result of its expression, or Nothing if the expression
    ''' does not evaluate.
    ''' </summary>
    Public ReadOnly Property Value As IGH_Goo
      Get
        If Not m_valueValid Then
          m_valueValid = True
          m_value = Nothing
          If Not String.IsNullOrWhiteSpace(m_expression) Then
            Try
              Dim parser As New GH_ExpressionParser(True)
              Dim result As GH_Variant = parser.Evaluate(GH_ExpressionSyntaxWriter.RewriteForEvaluator(m_expression))
              If result IsNot Nothing Then m_value = result.ToGoo()
            Catch ex As Exception
              m_value = Nothing
            End Try
          End If
        End If
        Return m_value
      End Get
    End Property

    ''' <summary>
    ''' Gets whether the expression gives a value.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
      Get
        Return Value IsNot Nothing
      End Get
    End Property

    Public Sub ExpireValue()
      m_valueValid = False
      m_value = Nothing
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0} = {1}", m_name, m_expression)
    End Function

    Public Function Write(writer As GH_IWriter) As Boolean
      writer.SetString("Name", m_name)
      writer.SetString("Expression", m_expression)
      writer.SetBoolean("Selected", Selected)
      Return True
    End Function
    Public Function Read(reader As GH_IReader) As Boolean
      m_name = reader.GetString("Name")
      m_expression = reader.GetString("Expression")
      Dim selected As Boolean = False
      reader.TryGetBoolean("Selected", selected)
      Me.Selected = selected
      ExpireValue()
      Return True
    End Function
  End Class
End Namespace
