Option Strict On
Option Explicit On

Namespace Grasshopper.Kernel
Public NotInheritable Class EH_MathUtil
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Wrap integer within [0, N-1] range.
    ''' </summary>
    ''' <param name="X">Integer</param>
    ''' <param name="upper">Upper length</param>
    ''' <returns>Integer</returns>
    ''' <remarks>wrapped integer</remarks>
    Public Shared Function WrapInteger(ByVal X As Integer, ByVal upper As Integer) As Integer
        Return EH_MathUtil.WrapInteger(X, 0, upper)
    End Function

    ''' <summary>
    ''' Wrap integer within [lower, upper-1] range.
    ''' </summary>
    ''' <param name="X">Integer</param>
    ''' <param name="lower">Lower limit</param>
    ''' <param name="upper">Upper limit</param>
    ''' <returns>Integer</returns>
    ''' <remarks>Wrapped integer</remarks>
    Public Shared Function WrapInteger(ByVal X As Integer, ByVal lower As Integer, ByVal upper As Integer) As Integer
        If X >= lower AndAlso X < upper Then Return X
        Dim N As Integer = upper - lower
        ' An empty range has nothing to wrap into, so lower is returned.
        If N = 0 Then Return lower
        Dim T As Double = (X - lower) / N
        Dim I As Double = System.Math.Abs(T - Fix(T))
        ' Negative offsets count back from upper: X=-1 in [0,5) gives 4; exact multiples like -5
        ' give lower.
        If T < 0 Then
            If I = 0 Then
                Return lower
            Else
                Return CInt(upper - N * I)
            End If
        Else
            Return CInt(lower + N * I)
        End If
    End Function
End Class
End Namespace
