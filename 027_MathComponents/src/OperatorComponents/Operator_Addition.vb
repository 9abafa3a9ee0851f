' Supplies the addition cases for a generic two-input operator: integers, numbers, points,
' vectors, complex numbers and colours. Each override takes two typed values and returns the sum
' as an Object, so the output type depends on the pair. Integer sums can come back as Double, and
' colour channels are summed before being rebuilt into a colour.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace OperatorComponents

    Public Class Operator_Addition
        Inherits AbstractGenericOperator

        Public Sub New()
            MyBase.New("Addition", "A+B", "Mathematical addition")
        End Sub

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Default_24x24_Summation
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("A", "A", "First item for addition", GH_ParamAccess.item)
            pManager.AddGenericParameter("B", "B", "Second item for addition", GH_ParamAccess.item)
        End Sub

        Protected Overrides Function IntInt(ByVal A As Integer, ByVal B As Integer) As Object
            ' Both operands are widened to Int64 so the sum cannot overflow. A sum outside the
            ' Int32 range, such as 2147483647 + 1 = 2147483648, is returned as a Double; any other
            ' sum is returned as an Integer.
            Dim t As Int64 = Convert.ToInt64(A) + Convert.ToInt64(B)
            If t > Int32.MaxValue OrElse t < Int32.MinValue Then Return Convert.ToDouble(t)
            Return Convert.ToInt32(t)
        End Function

        Protected Overrides Function NumNum(ByVal A As Double, ByVal B As Double) As Object
            Return A + B
        End Function

        Protected Overrides Function PtPt(ByVal A As Point3d, ByVal B As Point3d) As Object
            ' Points are added coordinate by coordinate; for example, (1,2,3) plus (4,5,6) gives
            ' (5,7,9).
            Return A + B
        End Function

        Protected Overrides Function VecVec(ByVal A As Vector3d, ByVal B As Vector3d) As Object
            Return A + B
        End Function

        Protected Overrides Function PtVec(ByVal A As Point3d, ByVal B As Vector3d) As Object
            ' Adding a vector to a point moves the point, so the result is a Point3d.
            Return A + B
        End Function

        Protected Overrides Function VecPt(ByVal A As Vector3d, ByVal B As Point3d) As Object
            Return A + B
        End Function

        Protected Overrides Function CpxCpx(ByVal A As Grasshopper.Kernel.Types.Complex, ByVal B As Grasshopper.Kernel.Types.Complex) As Object
            Return A + B
        End Function

        Protected Overrides Function ColCol(A As Color, B As Color) As Object
            ' Channels are summed as Integer so totals above 255 are kept until ColourFromARGB
            ' receives them; for example, red 200 plus red 100 passes 300.
            Dim a1 As Integer = CInt(A.A) + CInt(B.A)
            Dim r1 As Integer = CInt(A.R) + CInt(B.R)
            Dim g1 As Integer = CInt(A.G) + CInt(B.G)
            Dim b1 As Integer = CInt(A.B) + CInt(B.B)
            Dim c1 As Color = MathComponents.ColourComponents.ColourUtil.ColourFromARGB(a1, r1, g1, b1)
            Return c1
        End Function
    End Class
End Namespace
