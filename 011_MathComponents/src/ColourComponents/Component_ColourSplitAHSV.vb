' Splits a colour into alpha, hue, saturation and brightness as floating-point values between 0
' and 1. SolveInstance reads one colour and writes four outputs. It rescales only the channels
' that System.Drawing.Color does not already report in that range.
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types
Imports Rhino.Geometry

Namespace ColourComponents

Public Class Component_ColourSplitAHSV
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Split AHSV", "AHSV", _
         "Split a colour into floating point {AHSV} channels", _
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
        pManager.Register_DoubleParam("Hue", "H", "Hue")
        pManager.Register_DoubleParam("Saturation", "S", "Saturation")
        pManager.Register_DoubleParam("Value", "V", "Value (Brightness)")

    End Sub

    ''' <summary>
    ''' Alpha is stored as a byte, so dividing it by 255.0 gives a value from 0 to 1. For example, a
    ''' fully opaque alpha of 255 gives 1.0.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Some variables for input channels...
        Dim col As GH_Colour = Nothing

        'Recover the input values from the Grasshopper Input...
        If Not DA.GetData(0, col) Then Return

        'Calculate the components...
        DA.SetData(0, col.Value.A / 255.0)
        ' GetHue returns degrees from 0 to 360, so dividing by 360 moves the value into the unit
        ' range. For example, a hue of 90 degrees becomes 0.25.
        DA.SetData(1, col.Value.GetHue() / 360.0)
        ' GetSaturation and GetBrightness already return values between 0 and 1, so they are
        ' written out unchanged.
        DA.SetData(2, col.Value.GetSaturation())
        DA.SetData(3, col.Value.GetBrightness())

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.septenary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' This GUID ties saved definitions to this component, so it has to stay the same.
            Return New Guid("{D84D2C2A-2813-4667-AFB4-46642581E5F9}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SplitAHSV
        End Get
    End Property

#End Region

End Class

End Namespace
