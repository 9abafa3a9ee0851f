' Creates a one-dimensional numeric domain from two numbers, with A as the start and B as the end,
' and outputs it as an interval value. Both numbers must be present and valid, or nothing is
' output.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace DomainComponents
    Public Class Component_MakeDomain
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Domain", "Dom", "Create a numeric domain from two numeric extremes.", "Maths", "Domain")
        End Sub
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' Neither input has a default, so the component produces nothing until both A and B
            ' are supplied.
            pManager.AddNumberParameter("Domain start", "A", "Start value of numeric domain", GH_ParamAccess.item)
            pManager.AddNumberParameter("Domain end", "B", "End value of numeric domain", GH_ParamAccess.item)
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddIntervalParameter("Domain", "I", "Numeric domain between {A} and {B}", GH_ParamAccess.item)
        End Sub
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim gA As GH_Number = Nothing
            Dim gB As GH_Number = Nothing

            If DA.GetData(0, gA) = False Then Return
            If DA.GetData(1, gB) = False Then Return
            ' Both reads happen before the validity tests, so an invalid A stops the solution even
            ' when B is valid.
            If gA.IsValid = False Then Return
            If gB.IsValid = False Then Return

            ' A and B keep the order given, so A 10 and B 0 give a domain running from 10 down to
            ' 0. Decomposing that domain returns 10 as Start and 0 as End.
            Dim gDomain As New GH_Interval(New Rhino.Geometry.Interval(gA.Value, gB.Value))
            DA.SetData(0, gDomain)
        End Sub

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_MakeInterval1
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{D1A28E95-CF96-4936-BF34-8BF142D731BF}")
            End Get
        End Property
    End Class
End Namespace
