' Supplies the multiplication cases for a generic two-input operator over integers, numbers,
' vectors, points, complex numbers and colours. Each override takes two typed values and returns
' the product as an Object, so the result type depends on the pair. An integer product that
' overflows comes back as a Double, and two vectors come back as a number. Colour channels are
' scaled from 0–255 into unit values with the shared constant before they are combined.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace OperatorComponents

    Public Class Operator_Multiplication
        Inherits AbstractGenericOperator

        ''' <summary>
        ''' Holds 1/255, so multiplying a channel byte by it maps the range 0 to 255 onto 0 to 1.
        ''' </summary>
        Private Shared OneOver255 As Double = 0.00392156862745098

        Public Sub New()
            MyBase.New("Multiplication", "A×B", "Mathematical multiplication")
        End Sub

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Default_24x24_Multiplication
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{B8963BB1-AA57-476e-A20E-ED6CF635A49C}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("A", "A", "First item for multiplication", GH_ParamAccess.item)
            pManager.AddGenericParameter("B", "B", "Second item for multiplication", GH_ParamAccess.item)
        End Sub

        Protected Overrides Function IntInt(ByVal A As Integer, ByVal B As Integer) As Object
            ' The Int64 product of two Int32 values cannot overflow, so the range check is exact.
            ' For example, 100000 × 100000 = 10000000000 exceeds Int32.MaxValue and is returned as
            ' a Double.
            Dim t As Int64 = Convert.ToInt64(A) * Convert.ToInt64(B)
            If t > Int32.MaxValue OrElse t < Int32.MinValue Then Return Convert.ToDouble(t)
            Return Convert.ToInt32(t)
        End Function

        Protected Overrides Function NumNum(ByVal A As Double, ByVal B As Double) As Object
            Return A * B
        End Function

        Protected Overrides Function VecVec(ByVal A As Vector3d, ByVal B As Vector3d) As Object
            ' RhinoCommon's Vector3d multiplication operator returns the dot product, so this case
            ' yields a Double rather than a vector.
            Return A * B
        End Function

        Protected Overrides Function NumVec(ByVal A As Double, ByVal B As Vector3d) As Object
            Return A * B
        End Function

        Protected Overrides Function VecNum(ByVal A As Vector3d, ByVal B As Double) As Object
            Return A * B
        End Function

        Protected Overrides Function PtNum(ByVal A As Point3d, ByVal B As Double) As Object
            ' Scales each coordinate of the point by B; for example, (1,2,3) × 2 gives (2,4,6).
            Return A * B
        End Function

        Protected Overrides Function NumPt(ByVal A As Double, ByVal B As Point3d) As Object
            Return A * B
        End Function

        Protected Overrides Function CpxCpx(ByVal A As Grasshopper.Kernel.Types.Complex, ByVal B As Grasshopper.Kernel.Types.Complex) As Object
            Return A * B
        End Function

        Protected Overrides Function ColCol(A As Color, B As Color) As Object
            ' Both channels are scaled to 0–1 before they are multiplied, so the product also
            ' stays within 0 to 1. For example, red 255 and red 128 give 1 × 0.502 = 0.502.
            Dim a1 As Double = OneOver255 * A.A * (OneOver255 * B.A)
            Dim r1 As Double = OneOver255 * A.R * (OneOver255 * B.R)
            Dim g1 As Double = OneOver255 * A.G * (OneOver255 * B.G)
            Dim b1 As Double = OneOver255 * A.B * (OneOver255 * B.B)
            Dim c1 As Color = MathComponents.ColourComponents.ColourUtil.ColourFromARGB(a1, r1, g1, b1)
            Return c1
        End Function

        Protected Overrides Function NumCol(A As Double, B As Color) As Object
            ' A is a plain factor applied to each 0–255 channel before scaling to unit range. With
            ' A = 0.5, a channel of 200 becomes about 0.392; an A above 1 can push a value past 1.
            Dim a1 As Double = B.A * A * OneOver255
            Dim r1 As Double = B.R * A * OneOver255
            Dim g1 As Double = B.G * A * OneOver255
            Dim b1 As Double = B.B * A * OneOver255
            Dim c1 As Color = MathComponents.ColourComponents.ColourUtil.ColourFromARGB(a1, r1, g1, b1)
            Return c1
        End Function

        Protected Overrides Function ColNum(A As Color, B As Double) As Object
            Dim a1 As Double = A.A * B * OneOver255
            Dim r1 As Double = A.R * B * OneOver255
            Dim g1 As Double = A.G * B * OneOver255
            Dim b1 As Double = A.B * B * OneOver255
            Dim c1 As Color = MathComponents.ColourComponents.ColourUtil.ColourFromARGB(a1, r1, g1, b1)
            Return c1
        End Function
    End Class
End Namespace
