' Decides whether B lies within a percentage band around A, and also outputs the unsigned
' difference between them. The band is measured from the magnitude of A, so the tolerance scales
' with A and not with B. Any unreadable or invalid input stops the method before either output is
' set.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing

Namespace OperatorComponents
Public Class Component_Similarity
    Inherits Grasshopper.Kernel.GH_Component
    Implements IGH_InitCodeAware

#Region " Component "

    Public Sub SetInitCode(ByVal code As String) Implements Kernel.IGH_InitCodeAware.SetInitCode
        ' Init code fills input index 1, the number B that is compared against A.
        Me.AssignInitCodeToInputParameter(1, code)
    End Sub

    Public Sub New()
        MyBase.New("Similarity", "Similar", "Test for similarity of two numbers", "Math", "Operators")
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_DoubleParam("First Number", "A", "Number to compare")
        pManager.Register_DoubleParam("Second Number", "B", "Number to compare to")
        ' T% defaults to 1.0, meaning B may deviate from A by one percent of |A|.
        pManager.Register_DoubleParam("Threshold", "T%", "Percentage (0% ~ 100%) of A that B is allowed to deviate before inequality is assumed", 1.0)
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Similarity", "=", "True if A ≈ B")
        pManager.Register_DoubleParam("Absolute difference", "dt", "The absolute difference between A and B")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim A As GH_Number = Nothing
        Dim B As GH_Number = Nothing
        Dim lBound, uBound As Double
        Dim SiR As Boolean
        Dim Perc As GH_Number = Nothing

        If Not (DA.GetData(0, A)) Then Return
        If Not (DA.GetData(1, B)) Then Return
        If Not (DA.GetData(2, Perc)) Then Return

        ' The validity checks run only after all three inputs have been read; an invalid number
        ' ends the method with no output.
        If Not (A.IsValid) Then Exit Sub
        If Not (B.IsValid) Then Exit Sub
        If Not (Perc.IsValid) Then Exit Sub

        ' Math.Abs keeps lBound below uBound when A is negative. A = 200 with T = 1 gives a band
        ' from 198 to 202, and A = -200 gives -202 to -198. When A is 0 the band collapses to a
        ' single point, so only B = 0 counts as similar.
        lBound = A.Value - Math.Abs(A.Value) * Perc.Value * 0.01
        uBound = A.Value + Math.Abs(A.Value) * Perc.Value * 0.01

        ' The bounds are inclusive: only values strictly below lBound or strictly above uBound
        ' clear SiR, so B equal to either bound is still similar.
        SiR = True
        If (B.Value < lBound) Then SiR = False
        If (B.Value > uBound) Then SiR = False

        DA.SetData(0, New GH_Boolean(SiR))
        ' dt is unsigned: A = 200 and B = 199 give 1, and swapping them also gives 1.
        DA.SetData(1, New GH_Number(Math.Abs(A.Value - B.Value)))
    End Sub

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            Return GH_Exposure.quarternary
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{40177D8A-A35C-4622-BCA7-D150031FE427}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_Similarity
        End Get
    End Property

#End Region
End Class
End Namespace
