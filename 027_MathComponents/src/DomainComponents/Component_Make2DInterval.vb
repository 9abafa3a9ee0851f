' Combines a U domain and a V domain into one two-dimensional domain. Both inputs must arrive and
' be valid; any failure ends the solution with no output. The Domain² Components component can
' split the result apart again.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace DomainComponents
    Public Class Component_Make2DInterval
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Domain²", "Dom²", "Create a two-dimensional numeric domain from two 1D domains.", "Maths", "Domain")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddIntervalParameter("Domain U", "U", "Domain in {u} direction", GH_ParamAccess.item)
            pManager.AddIntervalParameter("Domain V", "V", "Domain in {v} direction", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddInterval2DParameter("2D Domain", "I²", "Two dimensional numeric domain of {u} and {v}", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim gU As GH_Interval = Nothing
            Dim gV As GH_Interval = Nothing

            ' Both GetData calls run before either validity check, so a missing V input ends the
            ' solution even when U is valid.
            If DA.GetData(0, gU) = False Then Return
            If DA.GetData(1, gV) = False Then Return
            If gU.IsValid = False Then Return
            If gV.IsValid = False Then Return

            ' The intervals are taken from their goo wrappers and combined in U, V order. For
            ' example, U 0 to 1 and V 2 to 5 give a domain spanning 0 to 1 in u and 2 to 5 in v.
            Dim gDomain As New UVInterval(gU.Value, gV.Value)
            DA.SetData(0, gDomain)
        End Sub

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Make2DInterval1
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{8555A743-36C1-42b8-ABCC-06D9CB94519F}")
            End Get
        End Property
    End Class
End Namespace
