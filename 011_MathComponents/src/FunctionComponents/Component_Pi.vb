' Multiplies an input factor by pi and returns the product, replacing an overflowed infinity with
' Double.MaxValue or Double.MinValue. The Factor input defaults to 1, so an unconnected component
' outputs pi. Init code entered on placement is assigned to that input.
Namespace FunctionComponents

  Public Class Component_Pi
    Inherits Component_AbstractFunction
    Implements Grasshopper.Kernel.IGH_InitCodeAware

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Pi component.
    ''' </summary>
    Public Sub New()
      MyBase.New("Pi", "Pi", "Returns a factor of Pi.", "Math", "Util")
    End Sub

#End Region

#Region " InitCode Control "

    Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
      Me.AssignInitCodeToInputParameter(0, code)
    End Sub

#End Region

#Region " Parameters "
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_DoubleParam("Factor", "N", "Factor to be multiplied by Pi", 1.0R)
    End Sub
#End Region

#Region " Main Method "

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      Dim ret As Double = 0.0R
      ' Example: a factor of 2 gives 6.2832. A factor of 1e308 gives about 3.14e308, past the
      ' Double range, so the product becomes positive infinity and is clamped below.
      ret = x * System.Math.PI

      'Ensure the value is within +/- Maximum real number
      If Double.IsPositiveInfinity(ret) Then
        Return Double.MaxValue
      ElseIf Double.IsNegativeInfinity(ret) Then
        ' Double.MinValue is the most negative finite Double, not the smallest positive one.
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
        Return My.Resources.Default_24x24_Pi
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{0D2CCFB3-9D41-4759-9452-DA6A522C3EAA}")
      End Get
    End Property

#End Region

  End Class

End Namespace
