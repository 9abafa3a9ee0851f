' Outputs the argument of a complex number as one floating-point value. SolveInstance reads a
' single complex input and returns with no output if the value is missing or invalid. Otherwise it
' writes the value's Argument property to the only output.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types

Namespace ComplexComponents

Public Class Component_ComplexArgument
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Complex Argument", _
                   "Arg", _
                   "Get the argument of a Complex number", _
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

            Return My.Resources.Default_24x24_ComplexArgument

        End Get

    End Property

#End Region

#Region "MSC INherited Methods"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Saved definitions find this component by this GUID, so it must not change.
            Return New Guid("{BE715E4C-D6D8-447b-A9C3-6FEA700D0B83}")
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ComplexParam("Complex", "C", "Complex number to disembowel")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        ' The output is a plain number rather than a complex one, so it connects directly to
        ' ordinary numeric inputs.
        pManager.Register_DoubleParam("Argument", "A", "Argument of the Complex number [C]")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'some vars for inpur numbers
        Dim C As Complex = Complex.NaN

        'recover the input values from the Grasshopper Input
        If Not DA.GetData(0, C) Then Return

        ' C starts as Complex.NaN, so a value that GetData did not replace fails IsValid. An
        ' invalid number ends the iteration with no output.
        If Not C.IsValid Then Return

        'return the argument
        DA.SetData(0, C.Argument)

        Return

    End Sub

#End Region

End Class

End Namespace
