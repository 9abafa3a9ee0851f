Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_EPower_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      ' The last two arguments list it under Scalar and Polynomials.
      MyBase.New("Power of E", "Eº", "Raise e to the power of N.", "Scalar", "Polynomials")
    End Sub

    ''' <summary>
    ''' Large negative inputs underflow to zero, so x = -800 returns 0.0, and a NaN input returns
    ''' NaN.
    ''' </summary>
    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Large inputs overflow to positive infinity, which is still output. For example, x = 710
      ' exceeds Double.MaxValue.
      Return Math.Pow(Math.E, x)
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Emacht
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Saved definitions refer to this GUID, so it must stay fixed for them to reload this
        ' component.
        Return New System.Guid("{5F212B16-82A0-4699-BE4C-11529A9810AE}")
      End Get
    End Property

  End Class
End Namespace
