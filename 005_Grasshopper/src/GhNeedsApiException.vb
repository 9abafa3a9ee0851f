Namespace Grasshopper
''' <summary>
''' Exception thrown when a vanilla .NET feature has to be implemented
''' </summary>
Public Class GhNeedsApiException : Inherits System.NotImplementedException

  ''' <summary> Throws a new exception indicating that a vanilla .NET feature is missing </summary>
  Public Sub New()
    ' Leaves the message null, so the base exception's default message is used.
    MyBase.New()
  End Sub
  ''' <summary> Throws a new exception indicating that a vanilla .NET feature is missing </summary>
  Public Sub New(inner As Exception)
    ' Only the inner exception is kept as the cause; the message stays at the default.
    MyBase.New(Nothing, inner)
  End Sub
End Class
End Namespace
