' Splits a colour into alpha, red, green and blue channels as floating-point values from 0 to 1.
' SolveInstance reads one colour and returns with no output if the colour is missing or invalid.
' Otherwise it divides each byte channel by 255 and writes the four results in ARGB order.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types
Imports Rhino.Geometry

Namespace ColourComponents

Public Class Component_ColourSplitARGB
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Split ARGB", "ARGB", _
         "Split a colour into floating point {ARGB} channels.", _
         "Vector", _
         "Colour")

    End Sub

#End Region

#Region "MSC Inherited Methods"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ColourParam("Colour", "C", "Input colour")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_DoubleParam("Alpha", "A", "Alpha channel")
        pManager.Register_DoubleParam("Red", "R", "Red channel")
        pManager.Register_DoubleParam("Green", "G", "Green channel")
        pManager.Register_DoubleParam("Blue", "B", "Blue channel")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Some variables for input channels...
        Dim col As GH_Colour = Nothing

        'Recover the input values from the Grasshopper Input...
        If Not DA.GetData(0, col) Then Return

        ' An invalid colour leaves all four outputs empty for this iteration.
        If Not col.IsValid Then Return

        'Calculate the components...
        DA.SetData(0, col.Value.A / 255.0)
        ' Each byte channel from 0 to 255 maps to a value from 0.0 to 1.0. A red of 128 gives
        ' about 0.502, and 255 gives exactly 1.0.
        DA.SetData(1, col.Value.R / 255.0)
        DA.SetData(2, col.Value.G / 255.0)
        DA.SetData(3, col.Value.B / 255.0)

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.septenary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Grasshopper finds this component in saved definitions by this GUID, so it must not
            ' change.
            Return New Guid("{350F7D03-A48F-4121-BCEE-328CFE1ED9EF}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SplitARGB
        End Get
    End Property

#End Region

End Class

End Namespace
