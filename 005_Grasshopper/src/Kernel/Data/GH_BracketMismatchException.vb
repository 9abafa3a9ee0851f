' Exception for a path string whose brackets do not pair up, optionally carrying an integer
' location given by the thrower and exposed through Index.
Imports System

Namespace Grasshopper.Kernel.Data
    ''' <summary>
    ''' Represents a path parsing mismatched bracket error.
    ''' </summary>
    Public Class GH_BracketMismatchException : Inherits Exception

        ''' <summary>
        ''' Stays -1 unless the constructor that takes a location sets it, so -1 means no location
        ''' was given.
        ''' </summary>
        Private ReadOnly m_index As Integer = -1

#Region " Constructors "

        Public Sub New()
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal location As Integer)
            MyBase.New(message)
            m_index = location
        End Sub

#End Region

        Public ReadOnly Property Index() As Integer
            Get
                Return m_index
            End Get
        End Property
    End Class

End Namespace
