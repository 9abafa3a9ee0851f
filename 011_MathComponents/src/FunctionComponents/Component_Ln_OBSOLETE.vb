' Computes the natural logarithm of the input. The shared base class reads the number, calls this
' formula and writes the result unless it is NaN.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_Ln_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Natural logarithm", "Ln", "Compute the natural logarithm of a number.", "Scalar", "Polynomials")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' x = e gives 1. Negative input gives NaN, so nothing is written, while zero gives negative
      ' infinity, which is written.
      Return Math.Log(x)
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Ln
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{8B62751F-6FB4-4d03-A238-11AD6DB7483E}")
      End Get
    End Property

  End Class
End Namespace
