' Produces the conjugate of a complex number. SolveInstance reads one complex value and returns
' with no output if it is missing or invalid. Otherwise it outputs a new number with the same real
' part and the imaginary part negated, wrapped in GH_ComplexNumber.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types

Namespace ComplexComponents

Public Class Component_ComplexConjugate
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Complex Conjugate", _
                   "z*", _
                   "Create the conjugate of a Complex number", _
                   "Math", _
                   "Util")

    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.quarternary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
        Get

            Return My.Resources.Default_24x24_ComplexConjugate

        End Get

    End Property

#End Region

#Region "MSC INherited Methods"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' This GUID identifies the component in saved definitions, so it must not change.
            Return New Guid("{7D2A6064-51F0-45b2-ADC4-F417B30DCD15}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ComplexParam("Complex", "C", "Complex number to disembowel")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_ComplexParam("Conjugate", "C", "Conjugate of the Complex number [C]")

    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'some vars for inpur numbers
        Dim C As Complex = Complex.NaN

        'recover the input values from the Grasshopper Input
        If Not DA.GetData(0, C) Then Return

        ' Starting from Complex.NaN means a value GetData did not fill fails this check. For valid
        ' input, 3 + 4i becomes 3 − 4i, and a purely real number such as 5 + 0i comes back
        ' unchanged.
        If Not C.IsValid Then Return

        'return the conjugate
        DA.SetData(0, New GH_ComplexNumber( _
                      New Complex(C.Real, -C.Imaginary)))

        Return

    End Sub

#End Region

End Class


End Namespace
