Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ColourComponents
    ''' <summary>
    ''' Same as Component_ColourRGB, but channels are fractions where 1.0 means full intensity.
    ''' </summary>
    Public Class Component_ColourRGB_Fractional
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_ColourRGB_Fractional class, nested in the 
        ''' MathComponents.ColourComponents namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New("Colour RGB (f)", "fRGB", "Create a colour from floating point {RGB} channels.", "Vector", "Colour")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters in this component.
        ''' </summary>
        ''' <param name="pManager">Manager for the incoming parameters (Accessor).</param>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' Default alpha 1 scales to 255, so unconnected inputs again give opaque black. Inputs
            ' are read by index 0 to 3 in this order.
            pManager.Register_DoubleParam("Alpha", "A", "Alpha channel (1.0 = opaque)", 1)
            pManager.Register_DoubleParam("Red", "R", "Red channel", 0)
            pManager.Register_DoubleParam("Green", "G", "Green channel", 0)
            pManager.Register_DoubleParam("Blue", "B", "Blue channel", 0)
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
            Dim _ALPHA As GH_Number = Nothing
            Dim _RED As GH_Number = Nothing
            Dim _GREEN As GH_Number = Nothing
            Dim _BLUE As GH_Number = Nothing

            ' All four channels must arrive. A missing one returns before SetData and leaves the
            ' output empty.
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

            ' Channels that GH_Number reports as invalid are rejected before ColourUtil converts
            ' them. Any rejected channel leaves the output empty.
            If (_ALPHA.IsValid = False) Then
                Return
            End If

            If (_RED.IsValid = False) Then
                Return
            End If

            If (_GREEN.IsValid = False) Then
                Return
            End If

            If (_BLUE.IsValid = False) Then
                Return
            End If

            ' Double values select the fractional overload, which multiplies by 255. For example,
            ' 0.5 becomes 128, 1.2 becomes 306 and is clamped to 255, and -0.1 becomes 0. A
            ' product outside the Int32 range makes that overload throw.
            DA.SetData(0, ColourUtil.ColourFromARGB(_ALPHA.Value, _RED.Value, _GREEN.Value, _BLUE.Value))
        End Sub

#End Region

#Region "Colour Properties"

        ''' <summary>
        ''' Component_ColourRGB_Fractional Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourRGB_Fractional Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_ARGB_Fractional
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourRGB_Fractional ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions identify this component type by this GUID, so it must stay
                ' fixed.
                Return New System.Guid("{F35132C0-C298-4b9c-B446-42E960F52677}")
            End Get
        End Property

#End Region

    End Class
End Namespace
