Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry

Imports System
Imports System.Drawing

Namespace OperatorComponents
  ''' <summary>
  ''' Overrides IntInt for integer pairs and NumNum for floating pairs, returning results as Object.
  ''' </summary>
  Public Class Operator_Modulus
    Inherits AbstractGenericOperator

    Public Sub New()
      ' Only the name, nickname and description are passed to the base constructor.
      MyBase.New("Modulus", "Mod", "Divides two numbers and returns only the remainder.")
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Modulus
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{431BC610-8AE1-4090-B217-1A9D9C519FE2}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      ' Generic parameters accept any data type, so both integers and floating values can arrive
      ' here.
      pManager.Register_GenericParam("A", "A", "First number for modulo (dividend)")
      pManager.Register_GenericParam("B", "B", "Second number for modulo (divisor)")
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Result", "R", "The remainder of A/B")
    End Sub

    Protected Overrides Function IntInt(A As Integer, B As Integer) As Object
      ' VB Mod keeps the sign of the dividend: -7 Mod 3 = -1 and 7 Mod -3 = 1.
      If B = 0 Then
        ' An integer Mod by zero would throw DivideByZeroException, so the divisor is checked
        ' first, an error is reported, and Nothing is returned.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Integer modulus by zero is not allowed.")
        Return Nothing
      End If
      ' For example, 17 Mod 5 = 2, since 17 = 3 * 5 + 2.
      Return A Mod B
    End Function

    ''' <summary>
    ''' Double Mod also takes the dividend's sign: -7.5 Mod 2 = -1.5.
    ''' </summary>
    Protected Overrides Function NumNum(A As Double, B As Double) As Object
      ' Fractions work too: 7.5 Mod 2 = 1.5. A zero divisor yields NaN rather than an error.
      Return A Mod B
    End Function

  End Class
End Namespace
