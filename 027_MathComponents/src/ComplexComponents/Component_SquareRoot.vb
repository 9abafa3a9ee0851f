Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ComplexComponents
  ''' <summary>
  ''' Every nonzero complex number has two square roots; for -4 they are 2i and -2i. The result is
  ''' whichever one Complex.SquareRoot returns.
  ''' </summary>
  Public Class Component_SquareRoot
    Inherits AbstractComplexFunction

    Public Sub New()
      MyBase.New("Square Root", "Sqrt", "Compute the square-root of a complex number.", "Complex", "Polynomials")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Complex) As Complex
      Return x.SquareRoot()
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ComplexSquareRoot
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{5A22DC1A-907C-4e2f-B8DA-0E496C4E25BB}")
      End Get
    End Property
  End Class
End Namespace
