' Event data for a variable-parameter change, carrying the affected parameter, its side and an
' optional index.
Namespace Grasshopper.Kernel
Public Class EH_VarParamEventArgs
    Inherits EventArgs

#Region "members"
    Protected m_param As IEH_Param
    Protected m_side As EH_VarParamSide
    ''' <summary>
    ''' Stays -1 unless the three-argument constructor supplies an index, so readers can tell a
    ''' missing index apart from a real one.
    ''' </summary>
    Protected m_index As Integer
#End Region

#Region "constructors"
    Public Sub New(ByVal n_param As IEH_Param, ByVal n_side As EH_VarParamSide)
        m_param = n_param
        m_side = n_side
        m_index = -1
    End Sub
    ''' <summary>
    ''' Chains to the two-argument constructor first, then replaces its default index of -1 with
    ''' n_index.
    ''' </summary>
    Public Sub New(ByVal n_param As IEH_Param, ByVal n_side As EH_VarParamSide, ByVal n_index As Integer)
        Me.New(n_param, n_side)
        m_index = n_index
    End Sub
#End Region

#Region "properties"
    Public ReadOnly Property Index() As Integer
        Get
            Return m_index
        End Get
    End Property
    Public ReadOnly Property Side() As EH_VarParamSide
        Get
            Return m_side
        End Get
    End Property
    Public ReadOnly Property Param() As IEH_Param
        Get
            Return m_param
        End Get
    End Property
#End Region

End Class
End Namespace
