Imports System

Namespace Grasshopper.Kernel.Expressions
  ''' <summary>
  ''' Represents an exception that highlights difficulties during solver processing, not syntactical in nature.
  ''' </summary>
  Public Class GH_SolverException
    Inherits Exception

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_SolverException" /> class.
    ''' </summary>
    ''' <param name="nMessage">User-safe description of the exception.</param>
    Public Sub New(nMessage As String)
      ' Used for failures during solving that are not syntax faults, which GH_SyntaxException
      ' covers instead.
      MyBase.New(nMessage)
    End Sub
  End Class
End Namespace
