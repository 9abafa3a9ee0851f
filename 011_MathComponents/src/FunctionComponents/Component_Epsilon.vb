' Multiplies an input factor by Double.Epsilon and returns the product, replacing an infinite
' result with the finite Double limit of the same sign. The factor defaults to 1, and init code
' entered when the component is placed is assigned to that factor input.
Namespace FunctionComponents

  Public Class Component_Epsilon
    Inherits Component_AbstractFunction
    Implements Grasshopper.Kernel.IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Epsilon component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Epsilon", "Eps", "Returns a factor of double precision floating point epsilon.", "Math", "Util")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region " Parameters "
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_DoubleParam("Factor", "N", "Factor to be multiplied by epsilon", 1.0R)
    End Sub
#End Region

#Region " Main Method "

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Double.Epsilon is the smallest positive subnormal Double, about 4.94e-324, not the gap
      ' between 1 and the next Double. A factor of 1e300 therefore gives only about 4.94e-24.
      x = x * Double.Epsilon

      'Ensure the value is within +/- Maximum real number
      If Double.IsPositiveInfinity(x) Then
        ' Because Double.Epsilon is below 1, a finite factor cannot overflow here, so these
        ' branches run only when the factor itself is infinite.
        Return Double.MaxValue
      ElseIf Double.IsNegativeInfinity(x) Then
        Return Double.MinValue
      End If

      Return x
    End Function

#End Region

#Region " Component Variables "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return Grasshopper.Kernel.GH_Exposure.primary Or Grasshopper.Kernel.GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Epsilon
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{DEADF87D-99A6-4980-90C3-F98350AA6F0F}")
      End Get
    End Property

#End Region

  End Class

End Namespace
