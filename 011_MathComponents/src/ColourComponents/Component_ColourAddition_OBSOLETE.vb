' Adds two colours channel by channel, alpha included, and outputs the result. SolveInstance reads
' both colours and widens each byte channel to Integer, so the sums are not cut off at a byte. It
' passes the four sums to ColourUtil.ColourFromARGB and outputs that result's Value. The Exposure
' setting keeps the component off the toolbar.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types
Imports Rhino.Geometry

Namespace ColourComponents

Public Class Component_ColourAddition_OBSOLETE
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Addition", "Add", _
                   "Perform colour addition.", _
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
        ' If either colour input has no value, the method returns before any output is set for
        ' this iteration.
        If Not DA.GetData(1, colB) Then Return

        'Extract the components
        Dim Aa As Integer = colA.Value.A
        Dim Ra As Integer = colA.Value.R
        Dim Ga As Integer = colA.Value.G
        Dim Ba As Integer = colA.Value.B

        Dim Ab As Integer = colB.Value.A
        Dim Rb As Integer = colB.Value.R
        Dim Gb As Integer = colB.Value.G
        Dim Bb As Integer = colB.Value.B

        'Add each component
        Dim Ai As Integer = Aa + Ab
        ' Sums can go above 255. For example, red 200 plus red 100 gives 300, and the Integer type
        ' passes that full value to ColourFromARGB.
        Dim Ri As Integer = Ra + Rb
        Dim Gi As Integer = Ga + Gb
        Dim Bi As Integer = Ba + Bb

        'Build the Colour
        Dim col As System.Drawing.Color = ColourUtil.ColourFromARGB( _
            Ai, Ri, Gi, Bi).Value

        'Output the colour...
        DA.SetData(0, col)

    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Grasshopper uses this GUID to find the component in saved definitions, so changing
            ' it breaks existing files that use it.
            Return New Guid("{60327CA4-C548-40e6-A11F-3C6759582F13}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' A hidden exposure keeps the component out of the toolbar, but the GUID still lets
            ' existing definitions load it.
            Return GH_Exposure.hidden
        End Get
    End Property

#End Region

End Class

End Namespace
