' Raises 2 to the input power. The shared base class does the reading, the writing and the NaN
' filtering; this class supplies the formula, the icon and the GUID.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_2Power_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Power of 2", "2º", "Raise 2 to the power of N.", "Scalar", "Polynomials")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' x = 3 gives 8 and x = -2 gives 0.25. An overflowing result becomes infinity and is still
      ' written to the output.
      Return Math.Pow(2, x)
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_TweeMacht
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{A8BC9C24-1BCE-4b92-B7BA-ABCED2457C22}")
      End Get
    End Property

  End Class
End Namespace
