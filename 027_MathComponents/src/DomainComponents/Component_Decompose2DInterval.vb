' Splits a two-dimensional domain into its U and V one-dimensional domains on two outputs. It
' reverses the Domain² components in this folder. A missing or invalid input leaves both outputs
' empty.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace DomainComponents
    Public Class Component_Decompose2DInterval
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Domain² Components", "Dom", "Decompose a two-dimensional numeric domain into separate domains", "Maths", "Domain")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddInterval2DParameter("Domain", "I", "Base domain", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddIntervalParameter("U component", "U", "{u} component of domain", GH_ParamAccess.item)
            pManager.AddIntervalParameter("V component", "V", "{v} component of domain", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim gDomain As GH_Interval2D = Nothing
            If DA.GetData(0, gDomain) = False Then Return
            ' Invalid domains are rejected before either output is written, so U and V are set
            ' together or not at all.
            If gDomain.IsValid = False Then Return

            ' Output 0 receives the U interval and output 1 the V interval, matching the order in
            ' RegisterOutputParams. For example, a domain built from U 0 to 1 and V 2 to 5 yields
            ' those same two intervals.
            DA.SetData(0, gDomain.Value.U)
            DA.SetData(1, gDomain.Value.V)
        End Sub

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Decompose2DInterval
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{F0ADFC96-B175-46a6-80C7-2B0EE17395C4}")
            End Get
        End Property
    End Class
End Namespace
