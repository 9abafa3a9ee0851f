' Compares two numbers after rounding both to 12 decimal places, and reports equality and its
' negation as two boolean outputs.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing

Namespace OperatorComponents
Public Class Component_EqualTo
    Inherits Grasshopper.Kernel.GH_Component
    Implements IGH_InitCodeAware

#Region " Component "

    ''' <summary>
    ''' An init code string is routed to input index 1, so it supplies the second number B.
    ''' </summary>
    Public Sub SetInitCode(ByVal code As String) Implements Kernel.IGH_InitCodeAware.SetInitCode
        Me.AssignInitCodeToInputParameter(1, code)
    End Sub

    Public Sub New()
        MyBase.New("Equality", "Equals", "Test for (in)equality of two numbers", "Math", "Operators")
    End Sub

    Protected Overloads Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_DoubleParam("First Number", "A", "Number to compare")
        pManager.Register_DoubleParam("Second Number", "B", "Number to compare to")
    End Sub

    Protected Overloads Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Equality", "=", "True if A = B")
        pManager.Register_BooleanParam("Inequality", "≠", "True if A ≠ B")
    End Sub

    Protected Overloads Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
        Dim A, B As GH_Number
        A = Nothing : B = Nothing

        If Not (DA.GetData(0, A)) Then Return
        If Not (DA.GetData(1, B)) Then Return

        ' Rounding absorbs floating-point noise: 0.1 + 0.2 is 0.30000000000000004, which rounds to
        ' 0.3 and so equals B = 0.3. Values that differ only beyond the 12th decimal compare
        ' equal.
        Dim EqR As Boolean = Math.Round(A.Value, 12) = Math.Round(B.Value, 12)
        DA.SetData(0, New GH_Boolean(EqR))
        ' The inequality output is always the exact opposite of the equality output.
        DA.SetData(1, New GH_Boolean(Not EqR))
    End Sub

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
        Get
            ' The two exposure flags are combined with Or, placing the component in the fourth
            ' group and also marking it obscure.
            Return GH_Exposure.quarternary Or _
                GH_Exposure.obscure
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{5DB0FB89-4F22-4f09-A777-FA5E55AED7EC}")
        End Get
    End Property

#End Region

#Region " Values "
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Default_24x24_Equality
        End Get
    End Property

#End Region
End Class
End Namespace
