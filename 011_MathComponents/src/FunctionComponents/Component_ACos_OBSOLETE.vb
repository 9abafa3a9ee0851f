' Returns the angle in radians whose cosine is the input, as a one-argument function component
' hidden from the toolbar. Inputs that fall outside -1..1 by less than 0.001 are snapped to the
' nearest endpoint before the arc cosine is taken.
Namespace FunctionComponents

  Public Class Component_ACos_OBSOLETE
    Inherits Component_AbstractFunction

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance of the Acos component.
    ''' </summary>
    Public Sub New()
      MyBase.New("ArcCosine", "ACos", "Compute the angle whose cosine is the specified number.", "Scalar", "Trig")
    End Sub

#End Region

#Region " Main Method "

    ''' <summary>
    ''' Main function of the component.
    ''' </summary>
    ''' <param name="X">Argument.</param>
    ''' <returns>ArcCosine of argument.</returns>
    Protected Overrides Function PerformOperation(ByVal X As Double) As Double
      'Ensure that x is within -1..1
      If X < -1 AndAlso Math.Abs(-1 - X) < 0.001 Then
        ' Example: X = -1.0004 is within tolerance, so the result is Math.Acos(-1), which is pi; X
        ' = 1.0005 likewise gives Math.Acos(1), which is 0.
        Return Math.Acos(-1)
      ElseIf X > 1 AndAlso Math.Abs(X - 1) < 0.001 Then
        Return Math.Acos(1)
      End If
      ' Inputs further outside -1..1, such as 1.01, reach this line, and Math.Acos returns NaN for
      ' them.
      Return Math.Acos(X)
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
        Return My.Resources.Default_24x24_ACos
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{CFC280BB-332A-4828-BB4E-ACA6D88859AA}")
      End Get
    End Property

#End Region

  End Class

End Namespace
