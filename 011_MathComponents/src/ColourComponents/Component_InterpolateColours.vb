' Blends two colours by a factor, channel by channel, alpha included. SolveInstance reads both
' colours and the factor and widens each channel to Integer. For each channel it computes A +
' factor × (B − A) and rounds the result with CInt. It then builds the output colour through
' ColourUtil.ColourFromARGB.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types
Imports Rhino.Geometry

Namespace ColourComponents

Public Class Component_InterpolateColours
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Interpolation", "Intrp", _
                   "Interpolate (blend) between two colours.", _
                   "Vector", _
                   "Colour")

    End Sub

#End Region

#Region "MSC Inherited Methods"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ColourParam("Colour A", "A", "First colour")
        pManager.Register_ColourParam("Colour B", "B", "Second colour")
        ' The default factor of 0.5 gives the midpoint between the two colours.
        pManager.Register_DoubleParam("Factor", "F", "Interpolation factor", 0.5)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_ColourParam("Colour", "C", "Interpolated colour")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Some variables for input colours...
        Dim colA As GH_Colour = Nothing
        Dim colB As GH_Colour = Nothing
        Dim factor As GH_Number = Nothing

        'Recover the input values from the Grasshopper Input...
        If Not DA.GetData(0, colA) Then Return
        If Not DA.GetData(1, colB) Then Return
        If Not DA.GetData(2, factor) Then Return

        ' An invalid factor ends the iteration before any channel is computed.
        If Not factor.IsValid Then Return

        'Extract the components
        Dim Aa As Integer = colA.Value.A
        Dim Ra As Integer = colA.Value.R
        Dim Ga As Integer = colA.Value.G
        Dim Ba As Integer = colA.Value.B

        Dim Ab As Integer = colB.Value.A
        Dim Rb As Integer = colB.Value.R
        Dim Gb As Integer = colB.Value.G
        Dim Bb As Integer = colB.Value.B

        'Interpolate each component
        Dim Ai As Integer = CInt(Aa + factor.Value * (Ab - Aa))
        ' Factor 0 gives colour A and factor 1 gives colour B. For red values 0 and 200 with
        ' factor 0.25, the result is 50. The factor is not limited to 0–1 here, so factor 2 with
        ' red values 100 and 200 gives 300. CInt rounds halves to even, so 0.5 becomes 0 and 1.5
        ' becomes 2.
        Dim Ri As Integer = CInt(Ra + factor.Value * (Rb - Ra))
        Dim Gi As Integer = CInt(Ga + factor.Value * (Gb - Ga))
        Dim Bi As Integer = CInt(Ba + factor.Value * (Bb - Ba))

        Dim col As System.Drawing.Color = ColourUtil.ColourFromARGB( _
            Ai, Ri, Gi, Bi).Value

        'Output the colour...
        DA.SetData(0, col)

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Saved definitions refer to this component by this GUID, so it must not change.
            Return New Guid("{8B4DA37D-1124-436a-9DE2-952E4224A220}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_ColourInterpolation
        End Get
    End Property

#End Region

End Class

End Namespace
