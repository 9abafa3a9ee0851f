' Splits a complex number into its real and imaginary parts and writes them to two number outputs.
' SolveInstance reads one complex value and returns with no output if it is missing or invalid.
' Otherwise it writes the real part first and the imaginary part second.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types

Namespace ComplexComponents

Public Class Component_ComplexComponent
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Complex Components", _
                   "Complex", _
                   "Extract the Real and Imaginary components from a complex number", _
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

            Return My.Resources.Default_24x24_ComplexParts

        End Get

    End Property

#End Region

#Region "MSC INherited Methods"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Grasshopper ties saved definitions to this component through this GUID, so it has to
            ' stay unchanged.
            Return New Guid("{1F384257-B26B-4160-A6D3-1DCD89B64ACD}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ComplexParam("Complex", "C", "Complex number to disembowel")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_DoubleParam("Real", "R", "Real component of complex number")
        pManager.Register_DoubleParam("Imaginary", "i", "Imaginary component of complex number")

    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'some vars for inpur numbers
        Dim C As Complex = Complex.NaN

        'recover the input values from the Grasshopper Input
        If Not DA.GetData(0, C) Then Return

        ' Starting from Complex.NaN means an unfilled value also fails this check, so both outputs
        ' stay empty together.
        If Not C.IsValid Then Return

        ' Output 0 receives the real part and output 1 the imaginary part. For example, 3 + 4i
        ' gives 3 and 4.
        DA.SetData(0, C.Real)
        DA.SetData(1, C.Imaginary)

        Return

    End Sub

#End Region

End Class


End Namespace
