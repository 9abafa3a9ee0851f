Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.Drawing
Imports Rhino
Imports Rhino.Display

Namespace ColourComponents
    ''' <summary>
    ''' Builds a colour through RhinoCommon's ColorXYZ from CIE 1931 X, Y and Z stimuli plus an
    ''' alpha channel.
    ''' </summary>
    Public Class Component_ColourXYZ
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_ColourXYZ class, nested in the 
        ''' MathComponents.ColourComponents namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New("Colour XYZ", "XYZ", "Create a colour from floating point {XYZ} channels (CIE 1931 spec).", "Vector", "Colour")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters in this component.
        ''' </summary>
        ''' <param name="pManager">Manager for the incoming parameters (Accessor).</param>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' The defaults are alpha 1 with all three stimuli at 0. SolveInstance reads these by
            ' index 0 to 3, so registration order sets which value is which.
            pManager.Register_DoubleParam("Alpha", "A", "Alpha channel (alpha is defined in the range {0.0 to 1.0})", 1)
            pManager.Register_DoubleParam("X", "X", "X stimulus (X is defined in the range {0.0 to 1.0})", 0)
            pManager.Register_DoubleParam("Y", "Y", "Y stimulus (y is defined in the range {0.0 to 1.0})", 0)
            pManager.Register_DoubleParam("Z", "Z", "Z stimulus (Z is defined in the range {0.0 to 1.0})", 0)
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
            ' The NaN starts are replaced by every successful GetData. A failed GetData returns
            ' before any of them is used.
            Dim _ALPHA As Double = Double.NaN
            Dim _X As Double = Double.NaN
            Dim _Y As Double = Double.NaN
            Dim _Z As Double = Double.NaN

            ' Any missing channel ends the method before SetData, so no colour is output for that
            ' iteration.
            If (DA.GetData(0, _ALPHA) = False) Then
                Return
            End If

            If (DA.GetData(1, _X) = False) Then
                Return
            End If

            If (DA.GetData(2, _Y) = False) Then
                Return
            End If

            If (DA.GetData(3, _Z) = False) Then
                Return
            End If

            'Security : gaurd against invalid alpha values
            If (RhinoMath.IsValidDouble(_ALPHA) = False) Then
                ' RhinoMath.IsValidDouble rejects NaN, infinities and RhinoMath.UnsetValue. One
                ' invalid channel is enough to leave the output empty.
                Return
            End If

            'Security : gaurd against invalid X values
            If (RhinoMath.IsValidDouble(_X) = False) Then
                Return
            End If

            'Security : gaurd against invalid Y values
            If (RhinoMath.IsValidDouble(_Y) = False) Then
                Return
            End If

            'Security : gaurd against invalid Z values
            If (RhinoMath.IsValidDouble(_Z) = False) Then
                Return
            End If

            ' construct the colour.
            Dim _COLOR As New ColorXYZ(_ALPHA, _X, _Y, _Z)

            ' This component neither clamps nor wraps values, so out-of-range stimuli reach
            ' ColorXYZ unchanged. The cast to Color uses ColorXYZ's conversion operator.
            DA.SetData(0, CType(_COLOR, Color)) ' convert the ColorXYZ into a System.Drawing.Color

        End Sub

#End Region

#Region "Colour Properties"

        ''' <summary>
        ''' Component_ColourXYZ Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourXYZ ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions identify this component type by this GUID, so it must stay
                ' fixed.
                Return New System.Guid("{77185DC2-2F18-469d-9686-00F5B6049195}")
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourXYZ Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_XYZColor
            End Get
        End Property

#End Region

    End Class
End Namespace
