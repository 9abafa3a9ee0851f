' Packages the data for a parameter event: a code string, an optional tag object and a Handled
' flag. The constructors fill in code and tag or neither, and whatever is not passed stays
' Nothing. The properties read and write the protected fields directly, so subclasses may use
' either route.
Namespace Grasshopper.Kernel
    Public Class EH_ParamEventArgs
        Protected m_Code As String
        Protected m_Tag As Object
        ''' <summary>
        ''' Every new instance starts unhandled, so Handled reads False until something sets it.
        ''' </summary>
        Protected m_Handled As Boolean = False

#Region " Constructors "
        ''' <summary>
        ''' Code and Tag both stay Nothing here.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal sCode As String)
            m_Code = sCode
        End Sub
        Public Sub New(ByVal sCode As String, ByVal sTag As Object)
            m_Code = sCode
            m_Tag = sTag
        End Sub
#End Region

#Region " Properties "
        Public Property Code() As String
            Get
                Return m_Code
            End Get
            Set(ByVal value As String)
                m_Code = value
            End Set
        End Property
        Public Property Tag() As Object
            Get
                Return m_Tag
            End Get
            Set(ByVal value As Object)
                m_Tag = value
            End Set
        End Property
        Public Property Handled() As Boolean
            Get
                Return m_Handled
            End Get
            Set(ByVal value As Boolean)
                m_Handled = value
            End Set
        End Property
#End Region


    End Class
End Namespace
