Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ComplexComponents
  ''' <summary>
  ''' Squares the complex input, e.g. (1+2i)² = 1 + 4i + 4i² = -3+4i.
  ''' </summary>
  Public Class Component_Square
    Inherits AbstractComplexFunction

    Public Sub New()
      MyBase.New("Square", "Sqr", "Compute the square of a complex number.", "Complex", "Polynomials")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Complex) As Complex
      ' Delegates to the Complex type's Square method rather than multiplying x by itself here.
      Return x.Square()
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Secondary exposure puts this component in the second group of its toolbar panel, beside
        ' the exponential component.
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ComplexSquare
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' This GUID must stay unchanged and distinct from every other component's, since
        ' Grasshopper matches saved components by it.
        Return New Guid("{0B0F1203-2EA8-4250-A45A-CCA7AD2E5B76}")
      End Get
    End Property
  End Class
End Namespace
