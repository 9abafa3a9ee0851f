' Wraps Math.Atan as a hidden one-argument function component that returns an angle in radians for
' any Double input.
Namespace FunctionComponents

  Public Class Component_ATan_OBSOLETE
    Inherits Component_AbstractFunction

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Atan component.
    ''' </summary>
    Public Sub New()
      MyBase.New("ArcTangent", "ATan", "Compute the angle whose tangent is the specified number.", "Scalar", "Trig")
    End Sub

#End Region

#Region " Main Method "

    ''' <summary>
    ''' Main function of the component.
    ''' </summary>
    ''' <param name="X">Argument.</param>
    ''' <returns>ArcTangent of argument.</returns>
    Protected Overrides Function PerformOperation(ByVal X As Double) As Double
      ' Math.Atan accepts every Double, so no range guard is needed. Results lie within
      ' -pi/2..pi/2, positive and negative infinity give those limits, and NaN passes through.
      Return Math.Atan(X)
    End Function

#End Region

#Region " Component General "

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return Grasshopper.Kernel.GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ATan
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Grasshopper identifies this component type by its Guid, so the value must stay unchanged
        ' for saved definitions to find the component.
        Return New Guid("{7B312903-4782-438f-AA37-BA43F5083460}")
      End Get
    End Property

#End Region

  End Class

End Namespace
