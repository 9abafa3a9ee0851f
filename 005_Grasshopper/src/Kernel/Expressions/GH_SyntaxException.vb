Imports System

Namespace Grasshopper.Kernel.Expressions
  ''' <summary>
  ''' Represents an exception that highlights a fault in the syntax. 
  ''' </summary>
  Public Class GH_SyntaxException
    Inherits Exception

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_SyntaxException" /> class.
    ''' </summary>
    ''' <param name="nMessage">User-safe description of the exception.</param>
    Public Sub New(nMessage As String)
      ' The message is meant to be shown to the user as it is.
      MyBase.New(nMessage)
    End Sub
  End Class
End Namespace
