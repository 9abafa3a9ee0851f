' Computes the cosine of the input through the shared single-number base class, which handles
' input, output and NaN filtering.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_Cos_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Cosine", "Cos", "Compute the cosine of an angle.", "Scalar", "Trig")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' The input is taken in radians: Math.PI gives -1, and 0 gives 1.
      Return Math.Cos(x)
    End Function

    ''' <summary>
    ''' Repeats the hidden exposure the base class already returns, so this class stays hidden even
    ''' if the base default changes.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Cos
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{12278A4B-C131-4735-A3EE-BCB783083856}")
      End Get
    End Property
  End Class
End Namespace
