' A Trig component computes sinc(x) = sin(x)/x, using the limit value 1 at zero. It handles
' integers and numbers directly. Point and vector coordinates and interval ends are routed through
' Func_Num, so they share its near-zero guard.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports System.Drawing

Namespace FunctionComponents

  ''' <summary>
  ''' Compute sinc(t).
  ''' </summary>
Public Class FuncSinc
  Inherits AbstractGenericFunction

#Region "constructors/destructors"

  Public Sub New()
    MyBase.New("Sinc", "Sinc", "Compute the sinc (Sinus Cardinalis) of a value.", "Math", "Trig")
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
      Return New Guid("{A2D9503D-A83C-4d71-81E0-02AF8D09CD0C}")
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon() As Bitmap
    Get
      Return My.Resources.Default_24x24_Sinc
    End Get
  End Property

#End Region

#Region "Input handling"

  Protected Overrides Function Func_Int(ByVal x As Integer) As Object
    ' Dividing by zero would give NaN, so zero returns the limit 1.0; x = 3 gives sin(3)/3 ≈
    ' 0.047.
    If Math.Abs(x) = 0 Then Return 1.0
    Return (Math.Sin(x) / x)
  End Function
  Protected Overrides Function Func_Num(ByVal x As Double) As Object
    ' Values closer to zero than 1e-32 also return 1.0, since sin(x)/x already equals 1 to double
    ' precision there.
    If Math.Abs(x) < 1.0E-32 Then Return 1.0
    Return (Math.Sin(x) / x)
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

  ''' <summary>
  ''' Each end is mapped independently, so the result can be reversed: (0, π) gives (1, ≈0).
  ''' </summary>
  Protected Overrides Function Func_Dom(ByVal x As Interval) As Object
    Dim u As Double = Func_Num(x.T0)
    Dim v As Double = Func_Num(x.T1)
    Return New Interval(u, v)
  End Function
#End Region

End Class

End Namespace
