Imports System

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Represents a path parsing mismatched speech mark error.
  ''' </summary>
  Public Class GH_StringMismatchException : Inherits Exception

#Region " Constructors "

    ''' <summary>
    ''' Unlike the bracket error, this carries no position; only the message describes the mismatch.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub

#End Region

  End Class

End Namespace
