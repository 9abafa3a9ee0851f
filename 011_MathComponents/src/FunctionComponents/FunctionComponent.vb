' Three unary operator components are built on AbstractGenericFunction: negation, absolute value
' and reciprocal. Each overrides the base's per-type hooks for integers, numbers, complex values,
' points, vectors and intervals, and returns the result as Object. Negative and Absolute work on
' each coordinate directly. One Over X routes point, vector and interval coordinates through its
' Func_Num, so they share its zero check and error message.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports System.Drawing

Namespace FunctionComponents
  ''' <summary>
  ''' Negative of a value
  ''' </summary>
  Public Class OperatorSign
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("Negative", "Neg", "Compute the negative of a value.", "Math", "Operators")
    End Sub

#End Region

#Region "Access"
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{A3371040-E552-4bc8-B0FF-10A840258E88}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Negative
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' Integer.MinValue has no positive counterpart, so negating it overflows and, with VB's
      ' default overflow checking, throws OverflowException.
      Return -x
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      Return -x
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      Return New Complex(-x.Real, -x.Imaginary)
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
      Return New Point3d(-p.X, -p.Y, -p.Z)
    End Function
    Protected Overrides Function Func_Vec(ByVal p As Vector3d) As Object
      Return New Vector3d(-(p.X), -(p.Y), -(p.Z))
    End Function

    Protected Overrides Function Func_Dom(ByVal x As Interval) As Object
      ' Interval is a structure passed ByVal, so Reverse swaps T0 and T1 on this local copy only;
      ' (2, 5) comes back as (5, 2).
      x.Reverse()
      Return x
    End Function

#End Region

  End Class

  ''' <summary>
  ''' compute the absolute of a value.
  ''' </summary>
  Public Class OperatorAbsolute
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("Absolute", "Abs", "Compute the absolute of a value.", "Math", "Operators")
    End Sub

#End Region

#Region "Access"
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{28124995-CF99-4298-B6F4-C75A8E379F18}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Absolute
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' Math.Abs(Integer.MinValue) throws OverflowException because the positive value does not
      ' fit in an Integer.
      Return Math.Abs(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      Return Math.Abs(x)
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      ' Each part is made non-negative separately, so -3 + 4i becomes 3 + 4i, a complex value
      ' rather than the modulus 5.
      Return New Complex(Math.Abs(x.Real), Math.Abs(x.Imaginary))
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
      Return New Point3d(Math.Abs(p.X), Math.Abs(p.Y), Math.Abs(p.Z))
    End Function
    Protected Overrides Function Func_Vec(ByVal p As Vector3d) As Object
      Return New Vector3d(Math.Abs(p.X), Math.Abs(p.Y), Math.Abs(p.Z))
    End Function

    Protected Overrides Function Func_Dom(ByVal x As Interval) As Object
      ' Both ends are taken separately and their order is kept, so (-5, 2) becomes (5, 2), which
      ' is a reversed interval.
      x.T0 = Math.Abs(x.T0)
      x.T1 = Math.Abs(x.T1)
      Return x
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Calculates one over x.
  ''' </summary>
  Public Class FuncOneOverX
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("One Over X", "1/x", "Compute one over x.", "Math", "Polynomials")
    End Sub

#End Region

#Region "Access"
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{797D922F-3A1D-46fe-9155-358B009B5997}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_OneOverX
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' A zero integer flags an error on the component and returns Integer.MaxValue as the output
      ' instead of dividing.
      If (x = 0) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return Integer.MaxValue
      End If
      ' 1.0 is a Double, so the division is floating point: x = 4 gives 0.25 rather than integer
      ' 0.
      Return (1.0 / x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' Only exact zero is caught; a tiny value such as 1e-300 divides normally and gives 1e300.
      If (x = 0.0) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return Double.PositiveInfinity
      End If
      Return (1.0 / x)
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      Dim c As New Complex(1.0, 0.0)
      ' Division is done by the Complex type's / operator; no zero check or runtime message is
      ' added here.
      Return c / x
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
      ' Each coordinate goes through Func_Num, so a zero coordinate adds the error message and
      ' becomes positive infinity while the others are still inverted.
      Dim x As Double = Func_Num(p.X)
      Dim y As Double = Func_Num(p.Y)
      Dim z As Double = Func_Num(p.Z)
      Return New Point3d(x, y, z)
    End Function
    Protected Overrides Function Func_Vec(ByVal p As Vector3d) As Object
      Dim x As Double = Func_Num(p.X)
      Dim y As Double = Func_Num(p.Y)
      Dim z As Double = Func_Num(p.Z)
      Return New Vector3d(x, y, z)
    End Function

    Protected Overrides Function Func_Dom(ByVal x As Interval) As Object
      ' Both ends are inverted independently: (2, 4) gives (0.5, 0.25), a reversed interval, and a
      ' zero end becomes infinity.
      Dim u As Double = Func_Num(x.T0)
      Dim v As Double = Func_Num(x.T1)
      Return New Interval(u, v)
    End Function

#End Region

  End Class

End Namespace
