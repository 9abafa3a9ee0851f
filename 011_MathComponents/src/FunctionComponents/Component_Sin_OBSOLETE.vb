' Computes the sine of the input through the shared single-number base class, which handles input,
' output and NaN filtering.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_Sin_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Sine", "Sin", "Compute the sine of an angle.", "Scalar", "Trig")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' The input is in radians: Math.PI / 2 gives 1, and 0 gives 0.
      Return Math.Sin(x)
    End Function

    ''' <summary>
    ''' Restates the hidden exposure inherited from the base class, so this class stays hidden even
    ''' if the base default changes.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Sin
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{ECEE923B-1B93-4cf2-ACD6-680835503437}")
      End Get
    End Property
  End Class
End Namespace
