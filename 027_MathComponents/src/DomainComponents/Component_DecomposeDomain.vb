' Splits a one-dimensional numeric domain into its start and end numbers on two outputs, and does
' nothing when the input is missing.
Namespace DomainComponents
    Public Class Component_DecomposeDomain
        Inherits Grasshopper.Kernel.GH_Component

        Public Sub New()
            MyBase.New("Domain Components", "DomComp", "Decompose a numeric domain into its component parts.", "Maths", "Domain")
        End Sub
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddIntervalParameter("Domain", "I", "Base domain", Grasshopper.Kernel.GH_ParamAccess.item)
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddNumberParameter("Start", "S", "Start of domain", Grasshopper.Kernel.GH_ParamAccess.item)
            pManager.AddNumberParameter("End", "E", "End of domain", Grasshopper.Kernel.GH_ParamAccess.item)
        End Sub
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim gDomain As Grasshopper.Kernel.Types.GH_Interval = Nothing
            ' Unlike the 2D decomposer, no validity check follows, so the stored T0 and T1 are
            ' passed out whatever they hold.
            If DA.GetData(0, gDomain) = False Then Return

            ' T0 and T1 are written as stored, not as minimum and maximum, so a reversed domain
            ' from 5 to 2 gives Start 5 and End 2.
            DA.SetData(0, gDomain.Value.T0)
            DA.SetData(1, gDomain.Value.T1)
        End Sub

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.primary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_DecomposeInterval
            End Get
        End Property

        ''' <summary>
        ''' Saved definitions refer to this component by this id, so changing it stops existing
        ''' files from finding the component.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{825EA536-AEBB-41e9-AF32-8BAEB2ECB590}")
            End Get
        End Property
    End Class
End Namespace
