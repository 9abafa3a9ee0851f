' Reads a list of numbers and writes three outputs in sequence: the arithmetic mean, then the
' geometric mean, then the harmonic mean. The running total Rs is reset and reused for each mean,
' and every mean divides by nums.Count. Hidden exposure keeps the component off the toolbar, while
' its GUID still lets saved definitions load it.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Collections.Generic
Imports System.Drawing

Namespace OperatorComponents
Public Class Component_Average_OBSOLETE
    Inherits Grasshopper.Kernel.GH_Component

#Region " Component "
    Public Sub New()
        MyBase.New("Mean", "Mean", "Solves statistical means and averages for a set of numbers", "Scalar", "Util")
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_DoubleParam("Input", "I", "Input values for mean calculation", GH_ParamAccess.list)
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_DoubleParam("Arithmetic mean", "AM", "Arithmetic mean (average) of all input values")
        pManager.Register_DoubleParam("Geometric mean", "GM", "Geometric mean of all input values")
        pManager.Register_DoubleParam("Harmonic mean", "HM", "Harmonic mean of all input values")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim nums As New List(Of GH_Number)

        If Not (DA.GetDataList(0, nums)) Then Return
        If (nums.Count = 0) Then Exit Sub

        'Arithmetic mean solve
        Dim Rs As Double = 0
        For Each num As GH_Number In nums
            Rs += num.Value
        Next
        ' This is set before either check below can stop the method, so a non-empty list always
        ' gets its arithmetic mean.
        DA.SetData(0, Rs / nums.Count)

        'Geometric mean solve
        Rs = 0
        ' The geometric mean is taken as exp of the mean of the natural logs, which avoids forming
        ' the full product. For 2 and 8 the logs sum to ln 16, halving gives ln 4, and the result
        ' is 4.
        For Each num As GH_Number In nums
            ' A zero or negative value has no real logarithm, so the warning jumps past the
            ' geometric output to the harmonic section and leaves GM unset.
            If (num.Value <= 0) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Geometric mean cannot be solved for sets containing zeroes or negatives.") : GoTo NextProc
            Rs += Math.Log(num.Value)
        Next
        DA.SetData(1, Math.Exp(Rs / nums.Count))

NextProc:
        'Harmonic mean solve
        Rs = 0
        For Each num As GH_Number In nums
            ' Any value below 4.94E-321, including zero and all negatives, ends the method with a
            ' warning and no harmonic output.
            If (num.Value < 4.94E-321) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Harmonic mean cannot be solved for sets containing zeroes or negatives.") : Exit Sub
            Rs += 1 / num.Value
        Next
        ' For 2 and 8 the reciprocals sum to 0.625, and 2 / 0.625 gives 3.2.
        DA.SetData(2, nums.Count / Rs)

    End Sub

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{0BB7682F-333C-4bb7-B6FE-91ED2C886100}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_Average
        End Get
    End Property

#End Region
End Class
End Namespace
