' Splits a two-dimensional numeric domain into its four limits, U0, U1, V0 and V1, and puts each
' on its own numeric output. Grasshopper builds the ports through the two registration methods and
' then calls SolveInstance once per input item. The output indices used in SolveInstance follow
' the order in which the outputs are registered.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace DomainComponents
Public Class Component_Decompose2DInterval_Numeric
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Domain² Components", "Dom", "Decompose a two-dimensional numeric domain into four numbers", "Maths", "Domain")

    End Sub

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)

        pManager.AddInterval2DParameter("Domain", "I", "Base domain", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)

        pManager.AddNumberParameter("U min", "U0", "Lower limit of domain in {u} direction", GH_ParamAccess.item)
        pManager.AddNumberParameter("U max", "U1", "Upper limit of domain in {u} direction", GH_ParamAccess.item)
        pManager.AddNumberParameter("V min", "V0", "Lower limit of domain in {v} direction", GH_ParamAccess.item)
        pManager.AddNumberParameter("V max", "V1", "Upper limit of domain in {v} direction", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)

        Dim d As GH_Interval2D = Nothing
        If Not (DA.GetData(0, d)) Then Return

        ' An invalid domain sets none of the outputs, so no partial limits are passed downstream
        ' for that iteration.
        If Not (d.IsValid) Then Return

        DA.SetData(0, New GH_Number(d.Value.U0))
        DA.SetData(1, New GH_Number(d.Value.U1))
        DA.SetData(2, New GH_Number(d.Value.V0))
        DA.SetData(3, New GH_Number(d.Value.V1))
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' The flags combine, so the component is shown in the secondary section and is also
            ' marked obscure.
            Return GH_Exposure.secondary Or GH_Exposure.obscure
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get

            Return My.Resources.Default_24x24_Decompose2DInterval_Numeric
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get

            ' Saved documents identify this component type by this value, so it must stay fixed.
            Return New Guid("{47C30F9D-B685-4d4d-9B20-5B60E48D5AF8}")
        End Get
    End Property

End Class
End Namespace
