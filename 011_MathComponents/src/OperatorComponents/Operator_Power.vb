' Raises A to the power B for each supported pairing of input types in the generic operator,
' keeping integer results as integers when they fit. Points, vectors and colours are raised
' component by component rather than as whole values.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry

Imports System
Imports System.Drawing

Imports MathComponents.ColourComponents

Namespace OperatorComponents
  Public Class Operator_Power
    Inherits AbstractGenericOperator

    Public Sub New()
      MyBase.New("Power", "Pow", "Raise a value to a power.")
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_MachtsVerheffen
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{78FED580-851B-46fe-AF2F-6519A9D378E0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("A", "A", "The item to be raised")
      pManager.Register_GenericParam("B", "B", "The exponent")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Result", "R", "A raised to the B power")
    End Sub

    Protected Overrides Function IntInt(A As Int32, B As Int32) As Object
      ' An exponent of 0 or below goes straight to Math.Pow and returns a Double: 2 and -1 give
      ' 0.5, and 2 and 0 give 1.0 rather than the integer 1.
      If B < 1 Then Return Math.Pow(A, B)
      Dim rval As Int64 = A
      ' Multiplies repeatedly in Int64 from the second factor on. B = 1 runs no iterations and
      ' returns A, while 2 and 10 multiply nine times to give 1024.
      For i As Integer = 2 To B
        rval *= A
        ' Testing after every step keeps rval within Int32 range before each multiply, so the
        ' Int64 product cannot overflow. Reaching Int32.MaxValue or dropping below MinValue
        ' switches to the Double result of Math.Pow.
        If rval >= Int32.MaxValue OrElse rval < Int32.MinValue Then
          Return Math.Pow(A, B)
        End If
      Next
      Return Convert.ToInt32(rval)
    End Function

    Protected Overrides Function NumNum(A As Double, B As Double) As Object
      Return Math.Pow(A, B)
    End Function

    Protected Overrides Function CpxCpx(A As Grasshopper.Kernel.Types.Complex, B As Grasshopper.Kernel.Types.Complex) As Object
      Return A.Power(B)
    End Function

    Protected Overrides Function PtNum(A As Point3d, B As Double) As Object
      ' Each coordinate is raised on its own; a negative coordinate with a fractional exponent
      ' gives NaN from Math.Pow.
      Return New Point3d(Math.Pow(A.X, B), Math.Pow(A.Y, B), Math.Pow(A.Z, B))
    End Function

    Protected Overrides Function VecNum(A As Vector3d, B As Double) As Object
      Return New Vector3d(Math.Pow(A.X, B), Math.Pow(A.Y, B), Math.Pow(A.Z, B))
    End Function

    Protected Overrides Function ColNum(A As System.Drawing.Color, B As Double) As Object
      ' Channels are scaled to 0..1, raised, then scaled back up by 255. For example, red 128 with
      ' B = 2 gives about 0.502, then 0.252, then about 64.3.
      Dim nA As Double = A.A / 255
      Dim nR As Double = A.R / 255
      Dim nG As Double = A.G / 255
      Dim nB As Double = A.B / 255

      nA = Math.Pow(nA, B)
      nR = Math.Pow(nR, B)
      nG = Math.Pow(nG, B)
      nB = Math.Pow(nB, B)

      Return ColourUtil.ColourFromARGB(nA * 255, nR * 255, nG * 255, nB * 255)
    End Function

  End Class
End Namespace
