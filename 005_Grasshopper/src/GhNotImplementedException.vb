Namespace Grasshopper
''' <summary>
''' Exception thrown when Grasshopper .NET feature has to be implemented
''' </summary>
Public Class GhNotImplementedException : Inherits NotImplementedException

  ''' <summary> Throws a new exception indicating that a Grasshopper .NET feature is missing </summary>
  Public Sub New()
    ' Uses the default message of NotImplementedException.
    MyBase.New()
  End Sub
  ''' <summary> Throws a new exception indicating that a Grasshopper .NET feature is missing </summary>
  Public Sub New(inner As Exception)
    ' Wraps the inner exception as the cause and keeps the default message.
    MyBase.New(Nothing, inner)
  End Sub
End Class
End Namespace
