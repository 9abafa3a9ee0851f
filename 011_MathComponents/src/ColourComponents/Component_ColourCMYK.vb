Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.Drawing
Imports Rhino
Imports Rhino.Display

Namespace ColourComponents
    ''' <summary>
    ''' Builds a colour through RhinoCommon's ColorCMYK from cyan, magenta, yellow and key
    ''' fractions. Unlike the other colour components, it has no alpha input.
    ''' </summary>
    Public Class Component_ColourCMYK
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_ColourCMYK class, nested in the 
        ''' MathComponents.ColourComponents namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New("Colour CMYK", "CMYK", "Create a colour from floating point {CMYK} channels.", "Vector", "Colour")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters in this component.
        ''' </summary>
        ''' <param name="pManager">Manager for the incoming parameters (Accessor).</param>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' All four channels default to 0. SolveInstance reads them by index 0 to 3, so this
            ' order decides which value is cyan, magenta, yellow or key.
            pManager.Register_DoubleParam("Cyan", "C", "Cyan channel (cyan is defined in the range {0.0 to 1.0})", 0)
            pManager.Register_DoubleParam("Magenta", "M", "Magenta channel (magenta is defined in the range {0.0 to 1.0})", 0)
            pManager.Register_DoubleParam("Yellow", "Y", "Yellow channel (yellow is defined in the range {0.0 to 1.0})", 0)
            pManager.Register_DoubleParam("Key", "K", "Key channel (key is defined in the range {0.0 to 1.0})", 0)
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
            ' Each NaN start is overwritten by a successful GetData. A failed GetData returns
            ' before the value is read.
            Dim _CYAN As Double = Double.NaN
            Dim _MAGENTA As Double = Double.NaN
            Dim _YELLOW As Double = Double.NaN
            Dim _KEY As Double = Double.NaN

            ' Any missing channel returns before SetData, leaving the output empty for that
            ' iteration.
            If (DA.GetData(0, _CYAN) = False) Then
                Return
            End If

            If (DA.GetData(1, _MAGENTA) = False) Then
                Return
            End If

            If (DA.GetData(2, _YELLOW) = False) Then
                Return
            End If

            If (DA.GetData(3, _KEY) = False) Then
                Return
            End If

            'Security : gaurd against invalid cyan values
            If (RhinoMath.IsValidDouble(_CYAN) = False) Then
                ' RhinoMath.IsValidDouble rejects NaN, infinities and RhinoMath.UnsetValue. Any
                ' one invalid channel leaves the output empty.
                Return
            End If

            'Security : gaurd against invalid magenta values
            If (RhinoMath.IsValidDouble(_MAGENTA) = False) Then
                Return
            End If

            'Security : gaurd against invalid yellow values
            If (RhinoMath.IsValidDouble(_YELLOW) = False) Then
                Return
            End If

            'Security : gaurd against invalid key values
            If (RhinoMath.IsValidDouble(_KEY) = False) Then
                Return
            End If

            ' construct the colour.
            Dim _COLOR As New ColorCMYK(_CYAN, _MAGENTA, _YELLOW, _KEY)

            ' The four channels go to ColorCMYK exactly as given, with no clamping here. The cast
            ' to Color uses ColorCMYK's conversion operator.
            DA.SetData(0, CType(_COLOR, Color)) ' convert the ColorCMYK into a System.Drawing.Color

        End Sub

#End Region

#Region "Colour Properties"

        ''' <summary>
        ''' Component_ColourCMYK Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourCMYK ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions identify this component type by this GUID, so it must not
                ' change.
                Return New System.Guid("{17AF01A5-A846-4769-9478-DE1DF65A0AFA}")
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourCMYK Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_CMYK
            End Get
        End Property

#End Region

    End Class
End Namespace
