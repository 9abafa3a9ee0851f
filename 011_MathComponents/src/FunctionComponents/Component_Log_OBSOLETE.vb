' Computes the base-10 logarithm of the input. The shared base class does the reading, the writing
' and the NaN filtering.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_Log_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Logarithm", "Log", "Compute the Base-10 logarithm of a number.", "Scalar", "Polynomials")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' x = 1000 gives 3. Negative input gives NaN and an empty output, while zero gives negative
      ' infinity, which is still written.
      Return Math.Log10(x)
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Log
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{D0787F37-D976-48c9-A4B0-29D6C4059CF3}")
      End Get
    End Property

  End Class
End Namespace
