Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Undo

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Expression undo action for undoing the expression change on a parameter
  ''' component 
  ''' </summary>
  Public Class GH_ExpressionUndoAction : Inherits GH_ObjectUndoAction

    Private m_expression As String

    ''' <param name="obj">Object to record. It should implement
    ''' <see cref="T:Grasshopper.Kernel.IGH_ExpressionParameter"/></param>
    ''' <param name="expression">The  expression to record</param>
    Public Sub New(obj As IGH_DocumentObject, expression As String)
      ' Only the InstanceGuid is kept, not the object itself; the object is found again by that id
      ' when the action runs.
      MyBase.New(obj.InstanceGuid)
      m_expression = expression
    End Sub

    ''' <summary>
    ''' A changed expression makes existing results stale, so undo and redo both need a new
    ''' solution.
    ''' </summary>
    Public Overrides ReadOnly Property ExpiresSolution As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Recovers the expression.
    ''' </summary>
    ''' <param name="doc">Parent document. This should never be null.</param>
    ''' <param name="obj">Instance of <see cref="T:Grasshopper.Kernel.IGH_ExpressionParameter"/>
    ''' with matching InstanceGuid. This should never be null.</param>
    Protected Overrides Sub Object_Undo(doc As GH_Document, obj As IGH_DocumentObject)

      If TypeOf obj Is IGH_ExpressionParameter = False Then
        Throw New GH_UndoException("Object doesn't implement IGH_ExpressionParameter")
      End If

      Dim expp = DirectCast(obj, IGH_ExpressionParameter)
      ' The current expression is read before the stored one is written. It is then kept, so each
      ' call swaps the two values.
      Dim expression As String = expp.Expression
      expp.Expression = m_expression

      obj.ExpireSolution(False)

      m_expression = expression
    End Sub

    Protected Overrides Sub Object_Redo(doc As GH_Document,
                                        obj As IGH_DocumentObject)
      ' Because undo is a swap, running it again restores the later expression.
      Object_Undo(doc, obj)
    End Sub
  End Class
End Namespace
