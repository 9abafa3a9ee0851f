' Truncates a plain list of numbers. It clamps the factor to the range 0 to 1, sorts a copy of the
' input, and outputs the items between the NumTH lowest and the NumTH highest.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Collections.Generic
Imports System.Drawing

Namespace OperatorComponents
Public Class Component_Truncate_OBSOLETE
    Inherits Grasshopper.Kernel.GH_Component

#Region " Component "
    Public Sub New()
        MyBase.New("Truncate", "Trunc", "Perform truncation of numerical extremes", "Scalar", "Util")
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_DoubleParam("Input", "I", "Input values for mass addition", GH_ParamAccess.list)
        pManager.Register_DoubleParam("Truncation factor", "t", "Truncation factor. Must be between 0.0 (no trucation) and 1.0 (full truncation)", 0.0)
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_DoubleParam("Result", "T", "Truncated set")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim nums As New List(Of GH_Number)
        Dim truncf As GH_Number = Nothing

        If Not (DA.GetDataList(0, nums)) Then Return
        If Not (DA.GetData(1, truncf)) Then Return

        If (nums.Count = 0) Then Exit Sub

        ' Sorting happens on this separate list, so nums keeps its original order.
        Dim Values As New List(Of GH_Number)(nums.Count)
        Values.AddRange(nums)

        Dim TruncationFactor As Double = truncf.Value
        TruncationFactor = Math.Max(TruncationFactor, 0)
        TruncationFactor = Math.Min(TruncationFactor, 1)

        ' Full truncation would keep nothing, so the method exits without output.
        If (TruncationFactor = 1.0) Then Exit Sub

        ' CInt rounds half to even. With 10 values and t = 0.2, NumTH = 1, so the loop keeps
        ' indices 1 to 8, eight values.
        Dim NumTH As Integer = CInt(TruncationFactor * 0.5 * Values.Count)
        Values.Sort()

        Dim Result As New List(Of GH_Number)
        ' With NumTH = 0 the loop covers the full list, so a factor of 0 outputs every value in
        ' sorted order.
        For i = NumTH To Values.Count - 1 - NumTH
            Result.Add(Values(i))
        Next
        DA.SetDataList(0, Result)
    End Sub

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{A8DE2000-073D-412d-A0B2-3A4894BA71F8}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_BoxPlot
        End Get
    End Property

#End Region
End Class
End Namespace
