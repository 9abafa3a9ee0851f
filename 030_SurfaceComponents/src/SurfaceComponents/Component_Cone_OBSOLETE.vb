' Builds a cone from a base plane, radius and height in the same way as the newer Cone component,
' but outputs the Cone value itself and stays hidden with no icon. Unlike the newer component, the
' base plane has no default and no validity check, and both height and radius are kept away from
' zero.
Imports GH = Grasshopper
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.Drawing

Namespace SurfaceComponents.SurfaceComponents
    Public Class Component_Cone_OBSOLETE
        Inherits GH.Kernel.GH_Component


        '''<summary>
        ''' Initializes a new instance of the Component_Cone_OBSOLETE class.
        '''</summary>
        Public Sub New()
            MyBase.New("Cone [OBSOLETE]", _
                       "Cone", "This component is obsolete and has been replaced by another Cone component.", _
                       "Surface", "Primitive")
        End Sub

        '''<summary>
        ''' Registers all the input parameters for this component.
        '''</summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH.Kernel.GH_Component.GH_InputParamManager)
            ' No default plane is given, so GetData fails and nothing is produced until a plane is
            ' supplied.
            pManager.AddPlaneParameter("Base", "B", "Base plane of cone", GH.Kernel.GH_ParamAccess.item)
            pManager.AddNumberParameter("Radius", "R", "Radius at cone base", GH.Kernel.GH_ParamAccess.item, 0.5)
            pManager.AddNumberParameter("Length", "L", "Length override", GH.Kernel.GH_ParamAccess.item, 1.0)
        End Sub
        '''<summary>
        ''' Registers all the output parameters for this component.
        '''</summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddSurfaceParameter("Cone", "C", "The 3D cone", GH.Kernel.GH_ParamAccess.item)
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
            If Not Rhino.RhinoMath.IsValidDouble(_radius) Then Return
            If Not Rhino.RhinoMath.IsValidDouble(_height) Then Return
            Dim radius As Double = Math.Max(_radius, 4.94E-322) ' min allowed radius
            Dim height As Double = _height
            ' A height whose magnitude is below the floor, including zero, is replaced by the
            ' positive floor; any other negative height keeps its sign.
            If Math.Abs(height) < 4.94E-322 Then
                height = 4.94E-322 ' min allowed height
            End If

            'DO STUFF
            Dim dir As Vector3d = _plane.ZAxis * height
            _plane.Translate(dir)
            _plane.Flip()

            Dim cone As New Cone(_plane, height, radius)
            ' The Cone value is output as it is, not converted to a revolution surface here.
            DA.SetData(0, cone)
        End Sub


        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{22E61C07-C02F-4c53-B567-C821A164FD92}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH.Kernel.GH_Exposure
            Get
                ' Hidden exposure keeps this component off the toolbar.
                Return GH.Kernel.GH_Exposure.hidden
            End Get
        End Property

    End Class

End Namespace
