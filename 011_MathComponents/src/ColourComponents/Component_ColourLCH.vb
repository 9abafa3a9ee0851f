' Builds a colour from four floating-point CIE LCH channels: alpha, luminance, chroma and hue,
' each described as lying between 0.0 and 1.0. SolveInstance collects the four numbers and returns
' with no output if any of them is missing or invalid. Otherwise it builds a
' Rhino.Display.ColorLCH from them, converts it to a System.Drawing.Color and writes that to the
' single colour output.
Imports Grasshopper.Kernel


Namespace ColourComponents

Public Class Component_ColourLCH
    Inherits GH_Component

#Region "Constructors"

    Public Sub New()
        MyBase.New("Colour LCH", "LCH", _
                   "Create a colour from floating point {CIE LCH} channels.", _
                   "Vector", _
                   "Colour")

    End Sub

#End Region

#Region "MSC Inherited Methods"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        ' These defaults apply to unconnected inputs: alpha 1, luminance 0, chroma 1 and hue 0.5.
        pManager.Register_DoubleParam("Alpha", "A", "Alpha channel (alpha is defined in the range {0.0 to 1.0})", 1#)
        pManager.Register_DoubleParam("Luminance", "L", "Luminance channel (luminance is defined in the range {0.0 to 1.0})", 0#)
        pManager.Register_DoubleParam("Chroma", "C", "Chromaticity channel (chroma is defined in the range {0.0 to 1.0})", 1#)
        pManager.Register_DoubleParam("Hue", "H", "Hue channel (hue is defined in the range {0.0 to 1.0})", 0.5)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_ColourParam("Colour", "C", "Resulting colour")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'Some variables for input channels...
        Dim AChannel As Double = System.Double.NaN
        ' The channels start as NaN, so a channel is usable only once GetData has replaced its
        ' value.
        Dim LChannel As Double = System.Double.NaN
        Dim CChannel As Double = System.Double.NaN
        Dim HChannel As Double = System.Double.NaN

        'Recover the input values from the Grasshopper Input...
        If Not DA.GetData(0, AChannel) Then Return
        If Not DA.GetData(1, LChannel) Then Return
        If Not DA.GetData(2, CChannel) Then Return
        If Not DA.GetData(3, HChannel) Then Return

        ' RhinoMath.IsValidDouble rejects NaN, infinite and unset values, so one bad channel ends
        ' the iteration before ColorLCH is built.
        If Not Rhino.RhinoMath.IsValidDouble(AChannel) Then Return
        If Not Rhino.RhinoMath.IsValidDouble(LChannel) Then Return
        If Not Rhino.RhinoMath.IsValidDouble(CChannel) Then Return
        If Not Rhino.RhinoMath.IsValidDouble(HChannel) Then Return

        'Build the Colour
        Dim LCH As New Rhino.Display.ColorLCH( _
            AChannel, _
            LChannel, _
            CChannel, _
            HChannel)
        ' The CType conversion uses the conversion that the Rhino ColorLCH type defines to turn an
        ' LCH value into a drawing colour.
        Dim col As System.Drawing.Color = CType(LCH, System.Drawing.Color)

        'Output the colour...
        DA.SetData(0, col)

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Saved definitions find this component by this GUID, so it must not change.
            Return New Guid("{75A07554-8A2C-4d87-81B9-D854F498509D}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_CIELCH
        End Get
    End Property

#End Region

End Class

End Namespace
