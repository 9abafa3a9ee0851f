Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ComplexComponents
  ''' <summary>
  ''' Uses e^(a+bi) = e^a(cos b + i sin b). For example, input iπ gives -1 and input 0 gives 1.
  ''' </summary>
  Public Class Component_Exponential
    Inherits AbstractComplexFunction

    Public Sub New()
      ' Shares the Complex category and Polynomials subcategory with the square component, so both
      ' appear in the same Grasshopper toolbar panel.
      MyBase.New("Exponential", "Exp", "Compute the exponential of a complex number.", "Complex", "Polynomials")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Complex) As Complex
      ' The maths is left to the Complex type's Exponential method, and this override adds no
      ' checks or conversions of its own.
      Return x.Exponential()
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ComplexExponent
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Grasshopper identifies saved instances of the component by this fixed GUID, so changing
        ' it would break existing definitions.
        Return New Guid("{582F96C6-ED0C-4710-9B5E-A05ADDBA9F42}")
      End Get
    End Property
  End Class
End Namespace
