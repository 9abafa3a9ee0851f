' Builds a cone surface that stands on a base plane with its tip at the given height along the
' plane's Z axis, and also outputs the tip point with its preview hidden. SolveInstance reads and
' checks the inputs, moves the plane to the tip and reverses it, builds the cone there, and
' outputs it as a revolution surface.
Imports GH = Grasshopper
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.Drawing

Namespace SurfaceComponents.SurfaceComponents

    Public Class Component_Cone
        Inherits GH.Kernel.GH_Component


        '''<summary>
        ''' Initializes a new instance of the Component_Cone class.
        '''</summary>
        Public Sub New()
            MyBase.New("Cone", "Cone", _
                       "Create a conical surface", _
                       "Surface", "Primitive")
        End Sub

        '''<summary>
        ''' Registers all the input parameters for this component.
        '''</summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddPlaneParameter("Base", "B", "Base plane", GH.Kernel.GH_ParamAccess.item, Plane.WorldXY)
            pManager.AddNumberParameter("Radius", "R", "Radius at cone base", GH.Kernel.GH_ParamAccess.item, 0.5)
            pManager.AddNumberParameter("Length", "L", "Cone height", GH.Kernel.GH_ParamAccess.item, 1.0)
        End Sub
        '''<summary>
        ''' Registers all the output parameters for this component.
        '''</summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddSurfaceParameter("Cone", "C", "Resulting cone", GH.Kernel.GH_ParamAccess.item)
            pManager.AddPointParameter("Tip", "T", "Tip of cone", GH.Kernel.GH_ParamAccess.item)

            ' Hides the Tip output's preview so that only the cone is drawn by default.
            pManager.HideParameter(1)
        End Sub


        '''<summary>
        ''' This is the method that actually does the work.
        '''</summary>
        Protected Overrides Sub SolveInstance(ByVal DA As GH.Kernel.IGH_DataAccess)
            Dim _plane As Plane = Plane.Unset
            Dim _radius As Double = Double.NaN
            Dim _height As Double = Double.NaN

            'TRY TO GET DATA
            If Not DA.GetData(0, _plane) Then Return
            If Not DA.GetData(1, _radius) Then Return
            If Not DA.GetData(2, _height) Then Return

            'VALIDITY CHECK
            If Not _plane.IsValid Then Return
            If Not Rhino.RhinoMath.IsValidDouble(_radius) Then Return
            If Not Rhino.RhinoMath.IsValidDouble(_height) Then Return
            ' A radius below the floor, including zero or a negative input, is raised to the
            ' floor, so the cone is never built with a non-positive radius; height gets no such
            ' floor here.
            Dim radius As Double = Math.Max(_radius, 4.94E-322) ' min allowed radius
            Dim height As Double = _height

            'DO STUFF
            Dim dir As Vector3d = _plane.ZAxis * height
            _plane.Translate(dir)
            _plane.Flip()

            Dim cone As New Cone(_plane, height, radius)
            DA.SetData(0, cone.ToRevSurface)
            ' After the move above, the cone's plane origin is its apex.
            DA.SetData(1, cone.Plane.Origin)
        End Sub


        Public Overrides ReadOnly Property Exposure() As GH.Kernel.GH_Exposure
            Get
                Return GH.Kernel.GH_Exposure.secondary
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{03E331ED-C4D1-4a23-AFA2-F57B87D2043C}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_ConeAR
            End Get
        End Property
    End Class

End Namespace
