' Multiplies an input factor by Euler's number e and returns the product. An overflowed result is
' clamped to the largest finite Double of matching sign. The factor defaults to 1, so an
' unconnected component yields e itself. Init code typed when the component is placed is routed
' into that factor input.
Namespace FunctionComponents

  Public Class Component_E
    Inherits Component_AbstractFunction
    Implements Grasshopper.Kernel.IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the E component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Natural logarithm", "E", "Returns a factor of the natural number (e).", "Math", "Util")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
      ' Index 0 is the Factor input registered below, which is the only input this class
      ' registers.
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region " Parameters "
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_DoubleParam("Factor", "N", "Factor to be multiplied by e", 1.0R)
    End Sub
#End Region

#Region " Main Method "

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      x = x * System.Math.E

      'Ensure the value is within +/- Maximum real number
      If Double.IsPositiveInfinity(x) Then
        ' Example: a factor of 1e308 gives about 2.72e308, beyond the Double range, so the
        ' resulting positive infinity is returned as Double.MaxValue. NaN is not caught and passes
        ' through.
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
        Return My.Resources.Default_24x24_e
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{B6CAC37C-21B9-46c6-BD0D-17FF67796578}")
      End Get
    End Property

#End Region


  End Class

End Namespace
