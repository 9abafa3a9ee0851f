' Carries one flag with a solution-expired notification; the flag is set once at construction and
' read back through Recompute.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
    ''' <summary>
    ''' SolutionExpired event args
    ''' </summary>
    Public Class GH_SolutionExpiredEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Defaults to False, but every constructor overwrites it.
        ''' </summary>
        Private m_recompute As Boolean = False
        Public Sub New(ByVal eRecompute As Boolean)
            m_recompute = eRecompute
        End Sub

        Public ReadOnly Property Recompute() As Boolean
            Get
                Return m_recompute
            End Get
        End Property
    End Class

End Namespace
