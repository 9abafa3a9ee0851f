' Records one object-loading failure as three plain strings, a name, a message and an exception
' type name, either given directly or taken from a caught exception; the values never change after
' construction.
Imports System

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Represents single erro message when loading object
  ''' </summary>
  Public Class GH_LoadingException
    Private _Name As String
    Private _Message As String
    Private _Type As String

    Public Sub New(ByVal name As String, ByVal message As String)
      ' Without a type, the type name defaults to "System.UnknownException".
      Me.New(name, message, "System.UnknownException")
    End Sub
    Public Sub New(ByVal name As String, ByVal message As String, ByVal type As String)
      _Name = name
      _Message = message
      _Type = type
    End Sub
    Public Sub New(ByVal name As String, ByVal ex As System.Exception)
      _Name = name
      _Message = ex.Message
      ' Uses the short type name, e.g. "ArgumentException", not the namespace-qualified one; ex
      ' must be non-null.
      _Type = ex.[GetType]().Name
    End Sub
    Public ReadOnly Property Name() As String
      Get
        Return _Name
      End Get
    End Property
    Public ReadOnly Property Message() As String
      Get
        Return _Message
      End Get
    End Property
    Public ReadOnly Property Type() As String
      Get
        Return _Type
      End Get
    End Property

  End Class

End Namespace
