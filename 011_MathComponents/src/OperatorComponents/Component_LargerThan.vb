' Tests whether A exceeds B and whether A is at least B, writing the strict and the non-strict
' result as two boolean outputs.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing

Namespace OperatorComponents
Public Class Component_LargerThan
    Inherits Grasshopper.Kernel.GH_Component
    Implements IGH_InitCodeAware

#Region " Component "
    Public Sub New()
        MyBase.New("Larger Than", "Larger", "Larger than (or equal to)", "Math", "Operators")
    End Sub

    Public Sub SetInitCode(ByVal code As String) Implements Kernel.IGH_InitCodeAware.SetInitCode
        ' Init code goes to input index 1, so it sets the threshold B rather than the tested
        ' number A.
        Me.AssignInitCodeToInputParameter(1, code)
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_DoubleParam("First Number", "A", "Number to test")
        ' B defaults to 0.0, so when B is left unconnected the outputs tell whether A is positive
        ' and whether A is non-negative.
        pManager.Register_DoubleParam("Second Number", "B", "Number to test against", 0.0)
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Larger than", ">", "True if A > B")
        pManager.Register_BooleanParam("… or Equal to", ">=", "True if A >= B")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim A, B As GH_Number
        A = Nothing : B = Nothing

        ' If either input cannot be read, the method returns before setting anything and both
        ' outputs stay empty for this iteration.
        If Not (DA.GetData(0, A)) Then Return
        If Not (DA.GetData(1, B)) Then Return
        ' The comparison is exact, with no tolerance: A = 3 and B = 3 give false for > and true
        ' for >=. A NaN on either side makes both outputs false.
        DA.SetData(0, New GH_Boolean(A.Value > B.Value))
        DA.SetData(1, New GH_Boolean(A.Value >= B.Value))
    End Sub

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            Return GH_Exposure.quarternary
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{30D58600-1AAB-42db-80A3-F1EA6C4269A0}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_LargerThan
        End Get
    End Property

#End Region
End Class
End Namespace
