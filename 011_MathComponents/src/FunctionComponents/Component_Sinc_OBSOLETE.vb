' Computes sin(x)/x through the shared base class. The removable singularity at zero is replaced
' by its limit value.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_Sinc_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Sinc", "Sinc", "Compute the sinc (Sinus Cardinalis) of an angle.", "Scalar", "Trig")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' At x = 0 the quotient would be 0/0, which is NaN, and the base class would drop it.
      ' Returning the limit value 1 keeps an output for zero and near-zero inputs.
      If (Math.Abs(x) < 1.0E-32) Then Return 1.0
      ' For x = Math.PI this is close to 0; for x = Math.PI / 2 it is about 0.6366.
      Return Math.Sin(x) / x
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Sinc
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{DA4BE42B-BA75-4249-A685-69CE78B6EE44}")
      End Get
    End Property
  End Class
End Namespace
