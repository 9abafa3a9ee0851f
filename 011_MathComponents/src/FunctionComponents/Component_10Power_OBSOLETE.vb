' Raises 10 to the input power. The shared base class handles the input, the output and the NaN
' filtering, so this class supplies only the formula, the icon and the GUID.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_10Power_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Power of 10", "10º", "Raise 10 to the power of N.", "Scalar", "Polynomials")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' x = 2 gives 100 and x = -1 gives 0.1. Inputs large enough to overflow give infinity, which
      ' is still written because only NaN is dropped.
      Return Math.Pow(10, x)
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_TienMacht
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{ED766861-662D-4462-90F6-29F87F8529CF}")
      End Get
    End Property

  End Class
End Namespace
