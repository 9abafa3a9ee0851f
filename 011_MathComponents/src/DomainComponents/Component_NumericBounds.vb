' Finds the smallest numeric domain that contains every valid number in a list. SolveInstance
' scans the list once, tracking the lowest and highest valid values, and writes the interval
' between them. An empty list, or a list with no valid numbers, produces no output.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
    Public Class Component_NumericBounds
        Inherits Grasshopper.Kernel.GH_Component

        Public Sub New()
            MyBase.New("Bounds", "Bnd", "Create a numeric domain which encompasses a list of numbers.", "Math", "Domain")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_DoubleParam("Numbers", "N", "Numbers to include in Bounds", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_IntervalParam("Domain", "I", "Numeric Domain between the lowest and highest numbers in {N}")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim N As New List(Of GH_Number)

            If Not DA.GetDataList(0, N) Then Return
            If N.Count = 0 Then Return

            ' Starting from the opposite extremes ensures that the first valid number sets both
            ' low and high.
            Dim low As Double = Double.MaxValue
            Dim high As Double = Double.MinValue

            For Each n_Inst In N

                ' Null entries are skipped, so they cannot affect the bounds.
                If n_Inst Is Nothing Then Continue For

                If n_Inst.IsValid Then

                    low = Math.Min(low, n_Inst.Value)
                    high = Math.Max(high, n_Inst.Value)

                End If

            Next

            ' low stays above high only when no valid number was seen. For N = 3, 7, 1 the loop
            ' ends with low 1 and high 7, and the domain 1 to 7 is written.
            If low > high Then Return

            DA.SetData(0, New GH_Interval(New Interval(low, high)))

        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_NumericBounds
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{F44B92B0-3B5B-493a-86F4-FD7408C3DAF3}")
            End Get
        End Property

    End Class
End Namespace
