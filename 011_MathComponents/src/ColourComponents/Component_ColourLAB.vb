Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.Drawing
Imports Rhino
Imports Rhino.Display

Namespace ColourComponents
    ''' <summary>
    ''' Builds a colour through RhinoCommon's ColorLAB from alpha, luminance and the two opposing
    ''' colour channels of CIE L*ab.
    ''' </summary>
    Public Class Component_ColourLAB
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_ColourLAB class, nested in the 
        ''' MathComponents.ColourComponents namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New("Colour L*ab", "L*AB", "Create a colour from floating point {CIE L*ab} channels.", "Vector", "Colour")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters in this component.
        ''' </summary>
        ''' <param name="pManager">Manager for the incoming parameters (Accessor).</param>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' Alpha and the first colour channel share the nickname "A". SolveInstance reads by
            ' index, so index 0 is alpha and index 2 is the A channel whatever the nicknames say.
            ' The defaults are alpha 1, L 0, A 1 and B 0.5.
            pManager.Register_DoubleParam("Alpha", "A", "Alpha channel (alpha is defined in the range {0.0 to 1.0})", 1)
            pManager.Register_DoubleParam("Luminance", "L", "Luminance channel (luminance is defined in the range {0.0 to 1.0})", 0)
            pManager.Register_DoubleParam("A", "A", "First colour channel (A is defined in the range {0.0 to 1.0})", 1)
            pManager.Register_DoubleParam("B", "B", "Opposing colour channel (B is defined in the range {0.0 to 1.0})", 0.5)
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
            ' before they are used.
            Dim _ALPHA As Double = Double.NaN
            Dim _L As Double = Double.NaN
            Dim _A As Double = Double.NaN
            Dim _B As Double = Double.NaN

            ' Any missing channel returns before SetData, so the output stays empty for that
            ' iteration.
            If (DA.GetData(0, _ALPHA) = False) Then
                Return
            End If

            If (DA.GetData(1, _L) = False) Then
                Return
            End If

            If (DA.GetData(2, _A) = False) Then
                Return
            End If

            If (DA.GetData(3, _B) = False) Then
                Return
            End If

            'Security : gaurd against invalid alpha values
            If (RhinoMath.IsValidDouble(_ALPHA) = False) Then
                ' RhinoMath.IsValidDouble rejects NaN, infinities and RhinoMath.UnsetValue. One
                ' invalid channel leaves the output empty.
                Return
            End If

            'Security : gaurd against invalid luminance values
            If (RhinoMath.IsValidDouble(_L) = False) Then
                Return
            End If

            'Security : gaurd against invalid A values
            If (RhinoMath.IsValidDouble(_A) = False) Then
                Return
            End If

            'Security : gaurd against invalid B values
            If (RhinoMath.IsValidDouble(_B) = False) Then
                Return
            End If

            ' construct the colour.
            Dim _COLOR As New ColorLAB(_ALPHA, _L, _A, _B)

            ' Values reach ColorLAB unchanged, since nothing here clamps or wraps them. The cast
            ' to Color uses ColorLAB's conversion operator.
            DA.SetData(0, CType(_COLOR, Color)) ' convert the ColorLAB into a System.Drawing.Color

        End Sub

#End Region

#Region "Colour Properties"

        ''' <summary>
        ''' Component_ColourLAB Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourLAB ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions identify this component type by this GUID, so it must stay
                ' fixed.
                Return New System.Guid("{F922ED44-6E4A-44a0-8B4B-4B4A46BDFE29}")
            End Get
        End Property

        ''' <summary>
        ''' Component_ColourLAB Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_CIELAB
            End Get
        End Property

#End Region

    End Class
End Namespace
