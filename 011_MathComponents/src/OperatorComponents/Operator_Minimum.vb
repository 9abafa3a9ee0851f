' Gives the lesser of two inputs through type-specific AbstractGenericOperator hooks. Integers and
' numbers compare by value, vectors by length and colours by brightness, and each hook returns one
' of its inputs unchanged.
Imports System
Imports System.Linq
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry


Namespace OperatorComponents
  Public Class Operator_Minimum
    Inherits AbstractGenericOperator

    Public Sub New()
      MyBase.New("Minimum", "Min", "Return the lesser of two items.", "Math", "Util")
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Min
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{57308B30-772D-4919-AC67-E86C18F3A996}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("A", "A", "First item for comparison")
      pManager.Register_GenericParam("B", "B", "Second item for comparison")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Result", "R", "The lesser of A and B")
    End Sub

    Protected Overrides Function IntInt(A As Int32, B As Int32) As Object
      Return Math.Min(A, B)
    End Function

    Protected Overrides Function NumNum(A As Double, B As Double) As Object
      ' Math.Min returns NaN if either number is NaN.
      Return Math.Min(A, B)
    End Function

    Protected Overrides Function VecVec(A As Vector3d, B As Vector3d) As Object
      ' Strict less-than means a tie goes to B: vectors (3,4,0) and (0,0,5), both of length 5,
      ' return B.
      Return If(A.Length < B.Length, A, B)
    End Function

    Protected Overrides Function ColCol(A As System.Drawing.Color, B As System.Drawing.Color) As Object
      ' Only RGB lightness is compared, so alpha and hue play no part, and colours of equal
      ' brightness return B.
      Return If(A.GetBrightness() < B.GetBrightness(), A, B)
    End Function
  End Class
End Namespace
