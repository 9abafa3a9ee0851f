' Supplies the per-type division rules for the generic A/B operator, plus a separate integer
' division component. Operator_Division overrides AbstractGenericOperator hooks, one per pairing
' of input types such as integer/integer, vector/number or colour/number. Each hook returns the
' quotient as an Object, or posts a Division by zero error and returns Nothing; the
' complex/complex hook has no zero test. Operator_IntegerDivision reads two integers and writes
' their truncated quotient.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Rhino
Imports Rhino.Geometry

Imports MathComponents.ColourComponents

Namespace OperatorComponents
  Public Class Operator_Division
    Inherits AbstractGenericOperator

    ''' <summary>
    ''' Reciprocal of 255, shared by all instances and used in ColNum to scale each divided channel
    ''' down by 255.
    ''' </summary>
    Private Shared _255 As Double = (1 / 255)

    Public Sub New()
      MyBase.New("Division", "A/B", "Mathematical division")
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Division
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{9C85271F-89FA-4e9f-9F4A-D75802120CCC}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("A", "A", "Item to divide (dividend)")
      pManager.Register_GenericParam("B", "B", "Item to divide with (divisor)")
    End Sub

    Protected Overrides Function IntInt(A As Int32, B As Int32) As Object
      If B = 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return Nothing
      End If

      ' VB's / on two integers yields a Double, so 7 / 2 returns 3.5, not 3; the Integer Division
      ' component below gives the truncating form.
      Return A / B
    End Function

    Protected Overrides Function NumNum(A As Double, B As Double) As Object
      ' The comparison is exact: only a divisor of exactly 0.0 is caught, while a tiny nonzero
      ' divisor passes and can give a very large result.
      If B = 0.0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return Nothing
      End If

      Return A / B
    End Function

    Protected Overrides Function VecNum(A As Vector3d, B As Double) As Object
      If B = 0.0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return Nothing
      End If
      ' Each component of the vector is divided by B through RhinoCommon's Vector3d division
      ' operator.
      Return A / B
    End Function

    Protected Overrides Function PtNum(A As Point3d, B As Double) As Object
      If B = 0.0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return Nothing
      End If
      Return A / B
    End Function

    Protected Overrides Function CpxCpx(A As Grasshopper.Kernel.Types.Complex, B As Grasshopper.Kernel.Types.Complex) As Object
      Return A / B
    End Function

    Protected Overrides Function ColNum(A As System.Drawing.Color, B As Double) As Object
      If B = 0D Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return Nothing
      End If

      ' Every channel, alpha included, is divided by B and then scaled by 1/255. For example, red
      ' 200 with B = 2 gives 100, which is passed on as about 0.392.
      Dim nA As Double = A.A / B
      Dim nR As Double = A.R / B
      Dim nG As Double = A.G / B
      Dim nB As Double = A.B / B

      Return ColourUtil.ColourFromARGB(nA * _255, nR * _255, nG * _255, nB * _255)
    End Function
  End Class

  Public Class Operator_IntegerDivision
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Integer Division", "A\B", "Mathematical integer division", "Math", "Operators")
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_IntegerDivision
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{54DB2568-3441-4ae2-BCEF-92C4CC608E11}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_IntegerParam("A", "A", "Item to divide (dividend)")
      pManager.Register_IntegerParam("B", "B", "Item to divide with (divisor)")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_IntegerParam("Result", "R", "Result of integer division")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim _A As Int32 = 0
      Dim _B As Int32 = 0

      If Not DA.GetData(0, _A) Then Return
      If Not DA.GetData(1, _B) Then Return

      ' The zero check must come before the \ operator, which throws on an integer divisor of zero
      ' instead of returning a value.
      If (_B = 0) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Division by zero")
        Return
      End If

      ' \ truncates toward zero: 7 \ 2 is 3 and -7 \ 2 is -3.
      DA.SetData(0, _A \ _B)
    End Sub

  End Class
End Namespace
