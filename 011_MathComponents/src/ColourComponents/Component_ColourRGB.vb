Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ColourComponents
    ''' <summary>
    ''' Builds an ARGB colour from integer channels. Clamping to 0 to 255 happens in ColourUtil, not
    ''' here.
    ''' </summary>
    Public Class Component_ColourRGB
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_ColourRGB class, nested in the 
        ''' MathComponents.ColourComponents namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New("Colour RGB", "RGB", "Create a colour from {RGB} channels.", "Vector", "Colour")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters in this component.
        ''' </summary>
        ''' <param name="pManager">Manager for the incoming parameters (Accessor).</param>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' With nothing connected, the defaults produce opaque black: alpha 255 and every
            ' colour channel 0. SolveInstance reads these by index 0 to 3, so the order must
            ' match.
            pManager.Register_IntegerParam("Alpha", "A", "Alpha channel (255 = opaque)", 255)
            pManager.Register_IntegerParam("Red", "R", "Red channel", 0)
            pManager.Register_IntegerParam("Green", "G", "Green channel", 0)
            pManager.Register_IntegerParam("Blue", "B", "Blue channel", 0)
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
            ' The GH_Integer wrappers stay Nothing only if GetData fails, and the method returns
            ' before reading them in that case.
            Dim _ALPHA As GH_Integer = Nothing
            Dim _RED As GH_Integer = Nothing
            Dim _GREEN As GH_Integer = Nothing
            Dim _BLUE As GH_Integer = Nothing

            ' Any missing channel returns before SetData, so the output stays empty for that
            ' iteration.
            If (DA.GetData(0, _ALPHA) = False) Then
                Return
            End If

            If (DA.GetData(1, _RED) = False) Then
                Return
            End If

            If (DA.GetData(2, _GREEN) = False) Then
                Return
            End If

            If (DA.GetData(3, _BLUE) = False) Then
                Return
            End If

            ' Integer values select the Integer overload of ColourFromARGB, which clamps each
            ' channel. For example, R = 300 gives a red channel of 255 and R = -20 gives 0.
            DA.SetData(0, ColourUtil.ColourFromARGB(_ALPHA.Value, _RED.Value, _GREEN.Value, _BLUE.Value))
        End Sub

#End Region

#Region "Colour Properties"

        ''' <summary>
        ''' Component_ColourRGB Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourRGB ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions identify this component type by this GUID, so it must never
                ' change.
                Return New System.Guid("{49D2E200-B34E-4e1c-82A3-07FEB4CB9378}")
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourRGB Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_ARGB
            End Get
        End Property

#End Region

    End Class
End Namespace
