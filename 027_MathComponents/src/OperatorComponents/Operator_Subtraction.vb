' Supplies the subtraction cases, A minus B, for a generic two-input operator over integers,
' numbers, points, vectors, complex numbers and colours. Each override takes two typed values and
' returns the difference as an Object, so the output type depends on the pair. Operand order
' matters in every case.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace OperatorComponents

    Public Class Operator_Subtraction
        Inherits AbstractGenericOperator

        '''<summary>Initializes a new instance of the Subtraction class.</summary>
        Public Sub New()
            MyBase.New("Subtraction", "A-B", "Mathematical subtraction")
        End Sub

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Default_24x24_Subtraction
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{2C56AB33-C7CC-4129-886C-D5856B714010}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("A", "A", "Item to subtract from (minuend)", GH_ParamAccess.item)
            pManager.AddGenericParameter("B", "B", "Item to subtract (subtrahend)", GH_ParamAccess.item)
        End Sub

        Protected Overrides Function IntInt(ByVal A As Integer, ByVal B As Integer) As Object
            ' Int64 arithmetic keeps the difference exact. For example, -2147483648 - 1 =
            ' -2147483649 is below Int32.MinValue and comes back as a Double.
            Dim t As Int64 = Convert.ToInt64(A) - Convert.ToInt64(B)
            If t > Int32.MaxValue OrElse t < Int32.MinValue Then Return Convert.ToDouble(t)
            Return Convert.ToInt32(t)
        End Function

        Protected Overrides Function NumNum(ByVal A As Double, ByVal B As Double) As Object
            Return A - B
        End Function

        Protected Overrides Function PtPt(ByVal A As Point3d, ByVal B As Point3d) As Object
            ' In RhinoCommon, the difference of two points is a Vector3d pointing from B to A.
            Return A - B
        End Function

        Protected Overrides Function VecVec(ByVal A As Vector3d, ByVal B As Vector3d) As Object
            Return A - B
        End Function

        Protected Overrides Function PtVec(ByVal A As Point3d, ByVal B As Vector3d) As Object
            ' Subtracting a vector from a point moves the point, so the result stays a Point3d.
            Return A - B
        End Function

        Protected Overrides Function VecPt(ByVal A As Vector3d, ByVal B As Point3d) As Object
            ' The point is converted to a vector first, so the result is a Vector3d. For example,
            ' vector (5,5,0) minus point (1,2,0) gives vector (4,3,0).
            Return A - New Vector3d(B)
        End Function

        Protected Overrides Function CpxCpx(ByVal A As Grasshopper.Kernel.Types.Complex, ByVal B As Grasshopper.Kernel.Types.Complex) As Object
            Return A - B
        End Function

        Protected Overrides Function ColCol(A As Color, B As Color) As Object
            ' Channels are subtracted as Integer, so a result can be negative, such as red 50
            ' minus red 100 giving -50. That value goes to ColourFromARGB unchanged.
            Dim a1 As Integer = CInt(A.A) - CInt(B.A)
            Dim r1 As Integer = CInt(A.R) - CInt(B.R)
            Dim g1 As Integer = CInt(A.G) - CInt(B.G)
            Dim b1 As Integer = CInt(A.B) - CInt(B.B)
            Dim c1 As Color = MathComponents.ColourComponents.ColourUtil.ColourFromARGB(a1, r1, g1, b1)
            Return c1
        End Function

    End Class

End Namespace
