' Multiplies a list of numbers together in order, outputting the final product and the running
' product after each factor.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing

Namespace OperatorComponents
Public Class Component_MassMultiplication
    Inherits Grasshopper.Kernel.GH_Component

#Region " Component "
    Public Sub New()
        MyBase.New("Mass Multiplication", "MM", "Perform mass multiplication of a list of numbers", "Math", "Operators")
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_DoubleParam("Input", "I", "Input numbers for mass multiplication", GH_ParamAccess.list)
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_DoubleParam("Result", "R", "Result of mass multiplication")
        pManager.Register_DoubleParam("Partial Result", "Pr", "List of partial results")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim List As New List(Of GH_Number)
        If Not (DA.GetDataList(0, List)) Then Return

        Dim PartialResult As New List(Of GH_Number)

        ' Starting at 1.0, the multiplicative identity, means a list with no non-null numbers
        ' yields R = 1.0 and an empty partial list.
        Dim Result As Double = 1.0

        For i As Integer = 0 To List.Count - 1 Step +1
            ' Null entries are skipped without adding a partial result, so the partial list can be
            ' shorter than the input.
            If (List(i) Is Nothing) Then Continue For
            Result = Result * List(i).Value
            ' For inputs 2, 3 and 4 the partial results are 2, 6 and 24, and R is 24.
            PartialResult.Add(New GH_Number(Result))
        Next

        DA.SetData(0, Result)
        DA.SetDataList(1, PartialResult)
    End Sub


    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            Return GH_Exposure.tertiary
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{921775F7-BF22-4cfc-A4DB-C415A56069C4}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_MassMultiplication
        End Get
    End Property

#End Region
End Class
End Namespace
