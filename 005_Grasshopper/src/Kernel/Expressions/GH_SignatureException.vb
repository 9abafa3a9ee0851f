Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Expressions
  ''' <summary>
  ''' Represents an exception that occurs when a function is called with incorrect parameters.
  ''' </summary>
  Public Class GH_SignatureException
    Inherits Exception

    ''' <summary>
    ''' The base constructor receives no text, so the message is stored here and exposed only
    ''' through the Message override.
    ''' </summary>
    Private _Message As String

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_SignatureException" /> class.
    ''' </summary>
    ''' <param name="args">Function arguments.</param>
    ''' <param name="name">Function name.</param>
    Public Sub New(args As List(Of GH_Variant), name As String)
      ' A null argument list gets the same wording as an empty one.
      If (args Is Nothing OrElse args.Count = 0) Then
        _Message = String.Format("Function {0} cannot be called without parameters.", name)
        Return
      End If

      If (args.Count = 1) Then
        _Message = String.Format("Function {0} is undefined for a parameter of type: {1}", name, args(0).Type)
        Return
      End If

      ' Types are joined with commas and an ampersand before the last. Three arguments of types A,
      ' B and C read "A, B & C", and two read "A & B".
      Dim types As String = String.Empty

      For i As Integer = 0 To args.Count - 1
        If (i = 0) Then
          types &= args(i).Type.ToString()
        ElseIf (i = args.Count - 1) Then
          types &= " & " & args(i).Type.ToString()
        Else
          types &= ", " & args(i).Type.ToString()
        End If
      Next

      _Message = String.Format("Function {0} is undefined for parameters: {1}", name, types)
    End Sub

    ''' <summary>
    ''' Gets the message describing the error.
    ''' </summary>
    ''' <returns>An error message that explains the reasons for this exception.</returns>
    Public Overrides ReadOnly Property Message As String
      Get
        Return _Message
      End Get
    End Property
  End Class
End Namespace
