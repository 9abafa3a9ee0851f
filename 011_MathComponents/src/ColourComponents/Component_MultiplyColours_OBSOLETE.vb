' Multiplies two colours channel by channel, alpha included. SolveInstance scales every byte
' channel of both colours to the range 0–1 and multiplies the matching pairs. It passes the four
' Double products to ColourUtil.ColourFromARGB and outputs that result's Value. The Exposure
' setting keeps the component off the toolbar.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types
Imports Rhino.Geometry

Namespace ColourComponents

Public Class Component_MultiplyColours_OBSOLETE
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Multiplication", "Mul", _
                   "Perform colour multiplication.", _
                   "Vector", _
                   "Colour")

    End Sub

#End Region

#Region "MSC Inherited Methods"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ColourParam("Colour A", "A", "First colour")
        pManager.Register_ColourParam("Colour B", "B", "Second colour")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_ColourParam("Colour", "C", "Resulting colour")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Some variables for input colours...
        Dim colA As GH_Colour = Nothing
        Dim colB As GH_Colour = Nothing

        'Recover the input values from the Grasshopper Input...
        If Not DA.GetData(0, colA) Then Return
        If Not DA.GetData(1, colB) Then Return

        'Extract the components
        Dim _1o255 As Double = 1.0 / 255.0   'to normalise the color channels [0,255]
        ' Scaling first keeps each product within 0 to 1, because both factors are in that range.
        ' For example, 255 and 128 become 1.0 and about 0.502, and their product is about 0.502.
        ' Multiplying by white therefore leaves a channel unchanged.
        Dim Aa As Double = _1o255 * colA.Value.A
        Dim Ra As Double = _1o255 * colA.Value.R
        Dim Ga As Double = _1o255 * colA.Value.G
        Dim Ba As Double = _1o255 * colA.Value.B

        Dim Ab As Double = _1o255 * colB.Value.A
        Dim Rb As Double = _1o255 * colB.Value.R
        Dim Gb As Double = _1o255 * colB.Value.G
        Dim Bb As Double = _1o255 * colB.Value.B

        'Multiply each component
        Dim Ai As Double = (Aa * Ab)
        ' Because neither factor is above 1, a product is never larger than either factor.
        ' Multiplication can only darken a channel or keep it the same, and a 0 in either colour
        ' gives 0.
        Dim Ri As Double = (Ra * Rb)
        Dim Gi As Double = (Ga * Gb)
        Dim Bi As Double = (Ba * Bb)

        'Build the Colour
        Dim col As System.Drawing.Color = ColourUtil.ColourFromARGB( _
            Ai, Ri, Gi, Bi).Value

        'Output the colour...
        DA.SetData(0, col)

    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Grasshopper looks up this component by this GUID when loading files, so it must stay
            ' fixed.
            Return New Guid("{035BF8A7-B9E0-4e37-B031-4567BC60D047}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' Hidden exposure keeps the component off the toolbar, while existing definitions can
            ' still load it.
            Return GH_Exposure.hidden
        End Get
    End Property

#End Region

End Class

End Namespace
