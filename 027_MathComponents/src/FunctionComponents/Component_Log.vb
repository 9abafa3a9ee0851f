Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Namespace FunctionComponents

  ''' <summary>
  ''' Exposes Base-10 logarithm as a one-input scalar function by overriding PerformOperation; the
  ''' base class Component_AbstractFunction decides how inputs reach it.
  ''' </summary>
  Public Class Component_Log
    Inherits Component_AbstractFunction

    Public Sub New()
      ' The five strings are passed straight to the base constructor; the last two place the
      ' component under "Scalar" and "Polynomials", shared by the logarithm and power components
      ' here.
      MyBase.New("Logarithm", "Log", "Compute the Base-10 logarithm of a number.", "Scalar", "Polynomials")
    End Sub

    ''' <summary>
    ''' Base-10 logarithm. Log10(100) = 2. An input of 0 gives negative infinity and a negative
    ''' input gives NaN, with no exception.
    ''' </summary>
    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Other edge values: Log10(1) = 0, Log10(0.001) = -3, positive infinity stays infinite and
      ' NaN stays NaN.
      Return System.Math.Log10(x)
    End Function
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Log
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Grasshopper identifies a component type by this Guid, so saved documents rely on it
        ' never changing; each class in this file uses a distinct value.
        Return New Guid("{D0787F37-D976-48c9-A4B0-29D6C4059CF3}")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Same shape as Component_Log, with only the logarithm base, names, icon and Guid differing.
  ''' </summary>
  Public Class Component_Ln
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Natural logarithm", "Ln", "Compute the natural logarithm of a number.", "Scalar", "Polynomials")
    End Sub

    ''' <summary>
    ''' Natural logarithm. Log(Math.E) = 1. An input of 0 gives negative infinity and a negative
    ''' input gives NaN.
    ''' </summary>
    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Log(1) = 0 and Log(10) ≈ 2.302585, which is the factor linking this result to Log10.
      Return System.Math.Log(x)
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Ln
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{8B62751F-6FB4-4d03-A238-11AD6DB7483E}")
      End Get
    End Property
  End Class

  Public Class Component_EPower
    Inherits Component_AbstractFunction

    Public Sub New()
      ' The nickname uses a superscript-like character in place of a caret.
      MyBase.New("Power of E", "Eº", "Raise e to the power of N.", "Scalar", "Polynomials")
    End Sub

    ''' <summary>
    ''' An input of 1 gives e and 0 gives 1. Above about 709.78 the result overflows to positive
    ''' infinity rather than throwing.
    ''' </summary>
    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' VB's ^ operator works on Doubles, so fractional and negative exponents are accepted: e ^
      ' -1 ≈ 0.3679, and a NaN exponent gives NaN.
      Return Math.E ^ x
    End Function

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Emacht
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{5F212B16-82A0-4699-BE4C-11529A9810AE}")
      End Get
    End Property
  End Class

  Public Class Component_2Power
    Inherits Component_AbstractFunction

    Public Sub New()
      ' Shares the "Polynomials" placement with the other power components.
      MyBase.New("Power of 2", "2º", "Raise 2 to the power of N.", "Scalar", "Polynomials")
    End Sub

    ''' <summary>
    ''' 2 ^ 10 = 1024 and 2 ^ -1 = 0.5. Exponents above 1024 give positive infinity.
    ''' </summary>
    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Large negative exponents shrink toward zero instead of failing; 2 ^ -1075 rounds to 0.
      Return 2.0 ^ x
    End Function
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_TweeMacht
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{A8BC9C24-1BCE-4b92-B7BA-ABCED2457C22}")
      End Get
    End Property
  End Class

  Public Class Component_10Power
    Inherits Component_AbstractFunction

    Public Sub New()
      ' Constructed like the other power components, differing only in its strings.
      MyBase.New("Power of 10", "10º", "Raise 10 to the power of N.", "Scalar", "Polynomials")
    End Sub

    ''' <summary>
    ''' 10 ^ 3 = 1000. Exponents above about 308.25 give positive infinity.
    ''' </summary>
    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Fractional exponents give roots: 10 ^ 0.5 ≈ 3.1623 and 10 ^ -2 = 0.01.
      Return 10.0 ^ x
    End Function
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_TienMacht
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{ED766861-662D-4462-90F6-29F87F8529CF}")
      End Get
    End Property
  End Class

  Public Class Component_Sin
    Inherits Component_AbstractFunction

    Public Sub New()
      ' Uses the "Trig" subcategory rather than "Polynomials", so it appears in a different panel
      ' group.
      MyBase.New("Sine", "Sin", "Compute the sine of an angle.", "Scalar", "Trig")
    End Sub

    ''' <summary>
    ''' The angle is in radians, so Sin(Math.PI / 2) = 1. Infinite or NaN input gives NaN.
    ''' </summary>
    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Results are not exact at multiples of pi: Sin(Math.PI) gives about 1.22E-16 rather than 0,
      ' because pi cannot be stored exactly.
      Return System.Math.Sin(x)
    End Function

    ''' <summary>
    ''' Sin is the only class here that overrides Exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Secondary puts the component in the second band of its panel.
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Sin
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Must stay fixed for the same reason as the other Guids, and must not match any of them.
        Return New Guid("{ECEE923B-1B93-4cf2-ACD6-680835503437}")
      End Get
    End Property
  End Class
End Namespace
