' Tests whether a number lies inside a numeric domain and, when it does not, reports how far it
' sits from the nearer end. SolveInstance reads the value and the domain. It then writes either
' True with a deviation of 0, or False with the distance to the closer of the domain's minimum and
' maximum.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
    Public Class Component_Includes
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Includes", "Inc", "Test a numeric value to see if it is included in the domain", "Math", "Domain")
        End Sub
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' The exposure flags combine, placing the component in the primary group and also
                ' marking it obscure.
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{F217F873-92F1-47ae-AD71-CA3C5A45C3F8}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_DomainIncludes
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_DoubleParam("Value", "V", "Value to test for inclusion")
            pManager.Register_IntervalParam("Domain", "D", "Domain to test with")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_BooleanParam("Includes", "I", "True if the value is included in the domain")
            pManager.Register_DoubleParam("Deviation", "D", "Distance between the value and the nearest value inside the domain")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim D As GH_Interval = Nothing
            Dim V As Double

            If Not DA.GetData(0, V) Then Return
            If Not DA.GetData(1, D) Then Return

            ' IncludesParameter decides membership, so the distance calculation only runs for
            ' values outside the domain.
            If D.Value.IncludesParameter(V) Then

                DA.SetData(0, New GH_Boolean(True))
                DA.SetData(1, New GH_Number(0.0))

            Else
                DA.SetData(0, New GH_Boolean(False))
                ' Min and Max are used rather than T0 and T1, so a reversed domain gives the same
                ' distance. For example, value 12 against the domain 10 to 0 gives min(|12 - 0|,
                ' |12 - 10|) = 2.
                DA.SetData(1, New GH_Number(Math.Min(Math.Abs(V - D.Value.Min), Math.Abs(V - D.Value.Max))))
            End If


        End Sub

    End Class
End Namespace
