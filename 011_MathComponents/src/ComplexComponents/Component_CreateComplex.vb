' Builds a complex number from a real and an imaginary number. SolveInstance reads both numeric
' inputs and passes them to the Complex constructor, real part first. It writes the result to the
' single complex output.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types

Namespace ComplexComponents

Public Class Component_CreateComplex
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Create Complex", _
                   "Complex", _
                   "Create a complex number from a Real and an Imaginary component", _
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

            Return My.Resources.Default_24x24_CreateComplex

        End Get

    End Property

#End Region

#Region "MSC INherited Methods"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Grasshopper loads this component from saved definitions by this GUID, so it must
            ' stay the same.
            Return New Guid("{63D12974-2915-4ccf-AC26-5D566C3BAC92}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        ' Both inputs default to 0.0, so a component with nothing connected outputs 0 + 0i.
        pManager.Register_DoubleParam("Real", "R", "Real component of complex number", 0.0)
        pManager.Register_DoubleParam("Imaginary", "i", "Imaginary component of complex number", 0.0)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_ComplexParam("Complex", "C", "Complex number")

    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        'vars for inpur numbers
        Dim x As Double
        Dim i As Double

        'recover the input values from the Grasshopper Input
        If Not DA.GetData(0, i) Then Return
        ' The local named i receives input 0 (Real) and x receives input 1 (Imaginary). Because
        ' the constructor takes i first, inputs 2 and 5 produce 2 + 5i. If either input is
        ' missing, the method returns without output.
        If Not DA.GetData(1, x) Then Return

        'output the number
        DA.SetData(0, New Complex(i, x))

    End Sub

#End Region

End Class


End Namespace
