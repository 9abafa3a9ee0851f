' Eight trigonometric components for the Math > Trig group: cosine, tangent, the three principal
' inverses, and the reciprocals secant, cosecant and cotangent. Each derives from
' AbstractGenericFunction and supplies per-type hooks. Integer input is widened to Double, and
' complex input is delegated to the matching member of the Complex value. Cosine and tangent call
' Math directly for every coordinate. The inverse functions route integers, point and vector
' coordinates and interval ends through Func_Num, so they share its clamping. The reciprocal
' classes override only the integer, number and complex hooks, and replace a near-zero denominator
' with the largest finite Double of matching sign.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports System.Drawing

Namespace FunctionComponents

  ''' <summary>
  ''' Compute the cosine of a value.
  ''' </summary>
  Public Class FuncCos
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("Cosine", "Cos", "Compute the cosine of a value", "Math", "Trig")
    End Sub

#End Region

#Region "Access"

    ''' <summary>
    ''' primary places the basic functions in the first section; the inverse and reciprocal classes
    ''' below use secondary and tertiary combined with obscure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Saved documents refer to the component by this ID, so each class keeps its own constant
        ' one.
        Return New Guid("{D2D2A900-780C-4d58-9A35-1F9D8D35DF6F}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Cos
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' Integer x is widened to Double and read as radians, so x = 3 gives cos(3) ≈ -0.99.
      Return Math.Cos(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      Return Math.Cos(x)
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      ' Complex input is handed to its own Cos member with no special cases added here.
      Return x.Cos
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
      ' Each coordinate is treated as an angle in radians on its own, so (0, π, π/2) becomes (1,
      ' -1, ≈0).
      Dim x As Double = Math.Cos(p.X)
      Dim y As Double = Math.Cos(p.Y)
      Dim z As Double = Math.Cos(p.Z)
      Return New Point3d(x, y, z)
    End Function
    Protected Overrides Function Func_Vec(ByVal p As Vector3d) As Object
      Dim x As Double = Math.Cos(p.X)
      Dim y As Double = Math.Cos(p.Y)
      Dim z As Double = Math.Cos(p.Z)
      Return New Vector3d(x, y, z)
    End Function

    Protected Overrides Function Func_Dom(ByVal x As Interval) As Object
      ' The ends are mapped separately and can swap order or collapse: (0, 2π) gives (1, 1).
      Dim u As Double = Math.Cos(x.T0)
      Dim v As Double = Math.Cos(x.T1)
      Return New Interval(u, v)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Compute the tangent of a value.
  ''' </summary>
  Public Class FuncTan
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("Tangent", "Tan", "Compute the tangent of a value", "Math", "Trig")
    End Sub

#End Region

#Region "Access"

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{0F31784F-7177-4104-8500-1F4F4A306DF4}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Tan
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' Integer x is widened to Double; x = 1 gives about 1.557.
      Return Math.Tan(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' Math.Tan does not stop at poles: π/2 as a Double is not exact, so it returns a very large
      ' finite value (about 1.6e16) rather than infinity.
      Return Math.Tan(x)
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      Return x.Tan
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
      ' Each coordinate goes straight to Math.Tan rather than through Func_Num; both give the same
      ' value here.
      Dim x As Double = Math.Tan(p.X)
      Dim y As Double = Math.Tan(p.Y)
      Dim z As Double = Math.Tan(p.Z)
      Return New Point3d(x, y, z)
    End Function
    Protected Overrides Function Func_Vec(ByVal p As Vector3d) As Object
      Dim x As Double = Math.Tan(p.X)
      Dim y As Double = Math.Tan(p.Y)
      Dim z As Double = Math.Tan(p.Z)
      Return New Vector3d(x, y, z)
    End Function

    Protected Overrides Function Func_Dom(ByVal x As Interval) As Object
      ' Ends are mapped separately, so an interval spanning a pole such as (1, 2) gives (≈1.557,
      ' ≈-2.185).
      Dim u As Double = Math.Tan(x.T0)
      Dim v As Double = Math.Tan(x.T1)
      Return New Interval(u, v)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Compute the principal arc sine.
  ''' </summary>
  Public Class FuncASin
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("ArcSine", "ASin", "Compute the angle whose sine is the specified value.", "Math", "Trig")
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
        Return New Guid("{CC15BA56-FAE7-4f05-B599-CB7C43B60E11}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_ASin
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' The integer is widened and passed to Func_Num, so only -1, 0 and 1 give real results; 2
      ' gives NaN from Math.Asin.
      Return Func_Num(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' Inputs just outside [-1, 1] by less than 0.001 are treated as the nearest end, absorbing
      ' rounding: x = 1.0005 gives asin(1) = π/2, while 1.01 falls through to Math.Asin and yields
      ' NaN.
      If (x < -1.0) AndAlso Math.Abs(-1.0 - x) < 0.001 Then
        Return Math.Asin(-1.0)
      ElseIf (x > 1.0) AndAlso Math.Abs(x - 1.0) < 0.001 Then
        Return Math.Asin(1.0)
      End If
      Return Math.Asin(x)
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      ' Complex input goes to its ASin member with none of the clamping Func_Num applies.
      Return x.ASin
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
      ' Coordinates go through Func_Num so each gets the same tolerance; (1.0004, 0, 2) gives
      ' (π/2, 0, NaN).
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
      ' asin is increasing, so an interval keeps its direction: (0, 1) gives (0, π/2).
      Dim u As Double = Func_Num(x.T0)
      Dim v As Double = Func_Num(x.T1)
      Return New Interval(u, v)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Compute the principal arc cosine.
  ''' </summary>
  Public Class FuncACos
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("ArcCosine", "ACos", "Compute the angle whose cosine is the specified value.", "Math", "Trig")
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
        Return New Guid("{49584390-D541-41f7-B5F6-1F9515AC0F73}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_ACos
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' Widened to Double and passed to Func_Num: 1 gives 0, -1 gives π, 0 gives π/2, and other
      ' integers give NaN.
      Return Func_Num(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' Same 0.001 tolerance as ArcSine: -1.0005 returns acos(-1) = π and 1.0005 returns 0, while
      ' anything further out gives NaN from Math.Acos.
      If (x < -1.0) AndAlso Math.Abs(-1.0 - x) < 0.001 Then
        Return Math.Acos(-1.0)
      ElseIf (x > 1.0) AndAlso Math.Abs(x - 1.0) < 0.001 Then
        Return Math.Acos(1.0)
      End If
      Return Math.Acos(x)
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      Return x.ACos
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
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
      ' acos is decreasing, so the ends swap order: (0, 1) gives (π/2, 0), a reversed interval.
      Dim u As Double = Func_Num(x.T0)
      Dim v As Double = Func_Num(x.T1)
      Return New Interval(u, v)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Compute the principal arc tangent.
  ''' </summary>
  Public Class FuncATan
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("ArcTangent", "ATan", "Compute the angle whose tangent is the specified value.", "Math", "Trig")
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
        Return New Guid("{B4647919-D041-419e-99F5-FA0DC0DDB8B6}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_ATan
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' atan accepts any real value, so no range check is made; x = 1 gives π/4.
      Return Func_Num(x)
    End Function

    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' Results lie within [-π/2, π/2]; positive and negative infinity map to the ends, and NaN
      ' stays NaN.
      Return Math.Atan(x)
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      Return x.ATan
    End Function

    Protected Overrides Function Func_Pt(ByVal p As Point3d) As Object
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
      ' atan is increasing, so interval direction is kept: (-1, 1) gives (-π/4, π/4).
      Dim u As Double = Func_Num(x.T0)
      Dim v As Double = Func_Num(x.T1)
      Return New Interval(u, v)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Compute the angles secant.
  ''' </summary>
  Public Class FuncSecant
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("Secant", "Sec", "Compute the secant (reciprocal of the Cosine) of an angle.", "Math", "Trig")
    End Sub

#End Region

#Region "Access"

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        ' tertiary Or obscure puts the reciprocal functions in a later section than the inverses,
        ' with the obscure flag set.
        Return GH_Exposure.tertiary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{60103DEF-1BB7-4700-B294-3A89100525C4}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Sec
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' Integers are widened and handled by Func_Num; 0 gives 1/cos 0 = 1.
      Return Func_Num(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' If |cos x| is below 1e-128, the result is Double.MinValue (the most negative finite
      ' Double) for a negative cosine, and Double.MaxValue otherwise, including exact zero. The
      ' output stays finite instead of becoming ±infinity.
      Dim y As Double = Math.Cos(x)
      If Math.Abs(y) < 1.0E-128 Then
        If (y < 0) Then
          Return Double.MinValue
        Else
          Return Double.MaxValue
        End If
      End If
      ' Example: x = π/3 gives cos ≈ 0.5 and a secant of about 2.
      Return 1.0 / y
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      ' Complex input goes to the Secant member of the value and bypasses the near-zero guard.
      Return x.Secant
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Compute the angles cosecant.
  ''' </summary>
  Public Class FuncCosecant
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("CoSecant", "Csc", "Compute the co-secant (reciprocal of the Sine) of an angle.", "Math", "Trig")
    End Sub

#End Region

#Region "Access"

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{D222500B-DFD5-45e0-933E-EABEFD07CBFA}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_CoSec
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      ' x = 0 is a pole: sin 0 is exactly 0, which is not negative, so Func_Num returns
      ' Double.MaxValue.
      Return Func_Num(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' Same guard as the secant, but on sin x; x = π/6 gives sin ≈ 0.5 and a cosecant of about 2.
      Dim Y As Double = Math.Sin(x)
      If Math.Abs(Y) < 1.0E-128 Then
        If (Y < 0) Then
          Return Double.MinValue
        Else
          Return Double.MaxValue
        End If
      End If
      Return 1.0 / Y
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      ' Complex input is delegated to the Cosecant member of the value without the guard.
      Return x.Cosecant
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Compute the angles cotangent.
  ''' </summary>
  Public Class FuncCoTangent
    Inherits AbstractGenericFunction

#Region "constructors/destructors"

    Public Sub New()
      MyBase.New("CoTangent", "Cot", "Compute the co-tangent (reciprocal of the Tangent) of an angle.", "Math", "Trig")
    End Sub

#End Region

#Region "Access"

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{1F602C33-F38E-4f47-898B-359F0A4DE3C2}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_CoTan
      End Get
    End Property

#End Region

#Region "Input handling"

    Protected Overrides Function Func_Int(ByVal x As Integer) As Object
      Return Func_Num(x)
    End Function
    Protected Overrides Function Func_Num(ByVal x As Double) As Object
      ' Cotangent is taken as 1/tan x; x = π/4 gives tan ≈ 1 and a result of about 1, while x = 0
      ' makes tan exactly 0, which hits the guard and returns Double.MaxValue.
      Dim Y As Double = Math.Tan(x)
      If Math.Abs(Y) < 1.0E-128 Then
        If (Y < 0) Then
          Return Double.MinValue
        Else
          Return Double.MaxValue
        End If
      End If
      ' At x = π/2, tan is a huge finite number, so this yields a tiny value near 0 rather than
      ' exactly 0.
      Return 1.0 / Y
    End Function

    Protected Overrides Function Func_Cpx(ByVal x As Complex) As Object
      ' Complex input uses the CoTan member of the value, without the near-zero guard.
      Return x.CoTan
    End Function

#End Region

  End Class

End Namespace
