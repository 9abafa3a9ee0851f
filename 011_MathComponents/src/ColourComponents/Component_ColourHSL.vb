Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.Drawing
Imports Rhino
Imports Rhino.Display

Namespace ColourComponents
    ''' <summary>
    ''' Builds a colour through RhinoCommon's ColorHSL from alpha, hue, saturation and luminance,
    ''' each described as a fraction from 0 to 1.
    ''' </summary>
    Public Class Component_ColourHSL
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_ColourHSL class, nested in the 
        ''' MathComponents.ColourComponents namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New("Colour HSL", "HSL", "Create a colour from floating point {HSL} channels.", "Vector", "Colour")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters in this component.
        ''' </summary>
        ''' <param name="pManager">Manager for the incoming parameters (Accessor).</param>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' The defaults (alpha 1, hue 0, saturation 1, luminance 0.5) give an opaque, fully
            ' saturated colour when nothing is connected. SolveInstance reads by index 0 to 3.
            pManager.Register_DoubleParam("Alpha", "A", "Alpha channel (alpha is defined in the range {0.0 to 1.0})", 1)
            pManager.Register_DoubleParam("Hue", "H", "Hue channel (hue is defined in the range {0.0 to 1.0})", 0)
            pManager.Register_DoubleParam("Saturation", "S", "Saturation channel (saturation is defined in the range {0.0 to 1.0})", 1)
            pManager.Register_DoubleParam("Luminance", "L", "Luminance channel (luminance is defined in the range {0.0 to 1.0})", 0.5)
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        ''' <param name="pManager">Manager for the outgoing parameters (Accessor).</param>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_ColourParam("Colour", "C", "Resulting colour")
        End Sub

#End Region

#Region "Solver"

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
        ''' to store data in output parameters.</param>
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            ' Each NaN start is overwritten by a successful GetData. If GetData fails, the method
            ' returns before the value is read.
            Dim _ALPHA As Double = Double.NaN
            Dim _HUE As Double = Double.NaN
            Dim _SATURATION As Double = Double.NaN
            Dim _LUMINANCE As Double = Double.NaN

            ' Any missing channel returns before SetData, so the output stays empty for that
            ' iteration.
            If (DA.GetData(0, _ALPHA) = False) Then
                Return
            End If

            If (DA.GetData(1, _HUE) = False) Then
                Return
            End If

            If (DA.GetData(2, _SATURATION) = False) Then
                Return
            End If

            If (DA.GetData(3, _LUMINANCE) = False) Then
                Return
            End If

            'Security : gaurd against invalid alpha values
            If (RhinoMath.IsValidDouble(_ALPHA) = False) Then
                ' IsValidDouble is False for NaN, infinities and RhinoMath.UnsetValue. Any such
                ' channel leaves the output empty.
                Return
            End If

            'Security : gaurd against invalid hue values
            If (RhinoMath.IsValidDouble(_HUE) = False) Then
                Return
            End If

            'Security : gaurd against invalid saturation values
            If (RhinoMath.IsValidDouble(_SATURATION) = False) Then
                Return
            End If

            'Security : gaurd against invalid luminance values
            If (RhinoMath.IsValidDouble(_LUMINANCE) = False) Then
                Return
            End If

            'NOTE: Input Hue is bound between 0 and 1.
            If (_HUE < 0 OrElse _HUE > 1) Then
                ' VB Mod keeps the sign of the dividend, so wrapping takes two steps. 1.25 Mod 1
                ' gives 0.25, while -0.25 Mod 1 stays -0.25. A hue of exactly 1 is left as it is.
                _HUE = _HUE Mod 1  ' arithmetic 'modulo' function.
            End If
            ' Only a negative remainder needs this step. For example, -0.25 becomes 0.75, which
            ' puts hue in the 0 to 1 range.
            If (_HUE < 0) Then
                _HUE += 1
            End If

            ' construct the colour.
            Dim _COLOR As New ColorHSL(_ALPHA, _HUE, _SATURATION, _LUMINANCE)

            ' Only hue is normalised here. Alpha, saturation and luminance reach ColorHSL exactly
            ' as given.
            DA.SetData(0, CType(_COLOR, Color)) ' convert the ColorHSL into a System.Drawing.Color

        End Sub

#End Region

#Region "Colour Properties"

        ''' <summary>
        ''' Component_ColourHSL Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourHSL ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions identify this component type by this GUID, so it must not
                ' change.
                Return New System.Guid("{A45D68B3-C299-4b17-BDAE-7975F216CEC6}")
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourHSL Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_AHSV
            End Get
        End Property

#End Region

    End Class
End Namespace
