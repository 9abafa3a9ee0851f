' Builds a two-dimensional domain from four numbers: a lower and an upper limit in u, and the same
' in v. Each pair of limits becomes a one-dimensional interval, and the two intervals are combined
' into one 2D domain on the single output. Any missing or invalid number ends the solution with no
' output.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace DomainComponents
    Public Class Component_Make2DInterval_Numeric
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Domain²", "Dom²", "Create a two-dimensinal numeric domain from four numbers.", "Maths", "Domain")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' With defaults of 0 and 1 in both directions, an unconnected component outputs the
            ' unit domain, 0 to 1 in u and 0 to 1 in v.
            pManager.AddNumberParameter("U min", "U0", "Lower limit of domain in {u} direction", GH_ParamAccess.item, 0.0)
            pManager.AddNumberParameter("U max", "U1", "Upper limit of domain in {u} direction", GH_ParamAccess.item, 1.0)
            pManager.AddNumberParameter("V min", "V0", "Lower limit of domain in {v} direction", GH_ParamAccess.item, 0.0)
            pManager.AddNumberParameter("V max", "V1", "Upper limit of domain in {v} direction", GH_ParamAccess.item, 1.0)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddInterval2DParameter("2D Domain", "I²", "Two dimensional numeric domain of {u} and {v}", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim gU0 As GH_Number = Nothing
            Dim gU1 As GH_Number = Nothing
            Dim gV0 As GH_Number = Nothing
            Dim gV1 As GH_Number = Nothing

            If DA.GetData(0, gU0) = False Then Return
            If DA.GetData(1, gU1) = False Then Return
            If DA.GetData(2, gV0) = False Then Return
            If DA.GetData(3, gV1) = False Then Return
            ' Validity is tested only after all four values are read, so all four inputs must be
            ' present before any of them is checked.
            If gU0.IsValid = False Then Return
            If gU1.IsValid = False Then Return
            If gV0.IsValid = False Then Return
            If gV1.IsValid = False Then Return

            ' Limits are used in the order given, not sorted, so U min 4 and U max 1 give a u
            ' interval running from 4 to 1.
            Dim gU As New Rhino.Geometry.Interval(gU0.Value, gU1.Value)
            Dim gV As New Rhino.Geometry.Interval(gV0.Value, gV1.Value)
            Dim gDomain As New UVInterval(gU, gV)

            ' The UVInterval is written directly, since the output parameter was registered for 2D
            ' intervals.
            DA.SetData(0, gDomain)
        End Sub

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Make2DInterval_Numeric
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{9083B87F-A98C-4e41-9591-077AE4220B19}")
            End Get
        End Property
    End Class
End Namespace
