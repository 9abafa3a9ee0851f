' Multiplies an input factor by the golden ratio, computed as (1 + sqrt 5) / 2 ≈ 1.618, and
' replaces an infinite result with the finite Double limit of the same sign. With the default
' factor of 1 the output is Phi itself. Init code entered on placement sets the factor.
Namespace FunctionComponents

  Public Class Component_Phi
    Inherits Component_AbstractFunction
    Implements Grasshopper.Kernel.IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Phi component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Golden Ratio", "Phi", "Returns a factor of the golden ratio (Phi).", "Math", "Util")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region " Parameters "
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_DoubleParam("Factor", "N", "Factor to be multiplied by Phi", 1.0R)
    End Sub
#End Region

#Region " Main Method "

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      Dim ret As Double = 0.0
      ' This is evaluated left to right as (x * 0.5) * (1 + sqrt 5); for x = 2 that is 1 * 3.236 =
      ' 3.236.
      ret = x * 0.5 * (1.0 + System.Math.Sqrt(5))

      'Ensure the value is within +/- Maximum real number
      If Double.IsPositiveInfinity(ret) Then
        ' Example: x = 1.5e308 gives 0.75e308 * 3.236 ≈ 2.4e308, which overflows to infinity and
        ' is returned as Double.MaxValue.
        Return Double.MaxValue
      ElseIf Double.IsNegativeInfinity(ret) Then
        Return Double.MinValue
      End If

      Return ret
    End Function

#End Region

#Region " Component Variables "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return Grasshopper.Kernel.GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_GoldenRatioPhi
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{CB22D3ED-93D8-4629-BDF2-C0C7C25AFD2C}")
      End Get
    End Property

#End Region

  End Class

End Namespace
