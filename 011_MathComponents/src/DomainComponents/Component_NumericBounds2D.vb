' Finds the smallest two-dimensional domain that contains the X and Y coordinates of every valid
' point in a list; Z is ignored. SolveInstance scans the points once, tracking the lowest and
' highest X and Y, and writes the X range as U and the Y range as V. An empty list, or a list
' without a valid point, produces no output.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
    Public Class Component_NumericBounds2D
        Inherits Grasshopper.Kernel.GH_Component

        Public Sub New()
            MyBase.New("Bounds 2D", "Bnd", "Create a numeric two-dimensional domain which encompasses a list of coordinates.", "Math", "Domain")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_PointParam("Coordinates", "C", "Two dimensional coordinates to include in Bounds", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_2DIntervalParam("Domain", "I", "Numeric two-dimensional domain between the lowest and highest numbers in {N.x ; N.y}")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim N As New List(Of GH_Point)

            If Not DA.GetDataList(0, N) Then Return
            If N.Count = 0 Then Return

            ' These opposite-extreme starting values let the first valid point set all four bounds
            ' at once.
            Dim low_x As Double = Double.MaxValue
            Dim high_x As Double = Double.MinValue
            Dim low_y As Double = Double.MaxValue
            Dim high_y As Double = Double.MinValue


            For Each n_Inst In N

                If n_Inst Is Nothing Then Continue For

                ' X and Y bounds are updated together from the same point, so either both pairs
                ' change or neither does.
                If n_Inst.IsValid Then

                    low_x = Math.Min(low_x, n_Inst.Value.X)
                    high_x = Math.Max(high_x, n_Inst.Value.X)

                    low_y = Math.Min(low_y, n_Inst.Value.Y)
                    high_y = Math.Max(high_y, n_Inst.Value.Y)

                End If

            Next

            ' Checking X alone is enough: because both axes update together, low_x exceeds high_x
            ' only when no valid point was seen. For the points (2, 5) and (4, 1), the domain is X
            ' 2 to 4 and Y 1 to 5.
            If low_x > high_x Then Return

            DA.SetData(0, New Grasshopper.Kernel.Types.UVInterval(New Interval(low_x, high_x), New Interval(low_y, high_y)))

        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_CoordinateBounds
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{DD53B24C-003A-4a04-B185-A44D91633CBE}")
            End Get
        End Property

    End Class
End Namespace
