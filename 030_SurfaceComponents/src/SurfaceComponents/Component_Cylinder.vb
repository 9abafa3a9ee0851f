Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports System.Drawing


Namespace SurfaceComponents.SurfaceComponents

    ''' <summary>
    ''' Constructs a cylinder based on a circle and a height
    ''' </summary>
    Public Class Component_Cylinder
        Inherits GH_Component


        ''' <summary>
        ''' Initializes a new instance of the Component_Cylinder class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Cylinder", "Cyl", _
                       "Create a cylindrical surface.", _
                       "Surface", "Primitive")
        End Sub


        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            ' The defaults apply when an input is left unconnected: a radius 0.5, length 1
            ' cylinder on world XY.
            pManager.AddPlaneParameter("Base", "B", "Base plane", GH_ParamAccess.item, Plane.WorldXY)
            pManager.AddNumberParameter("Radius", "R", "Cylinder radius", GH_ParamAccess.item, 0.5)
            pManager.AddNumberParameter("Length", "L", "Cylinder height", GH_ParamAccess.item, 1.0)
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.AddSurfaceParameter("Cylinder", "C", "Resulting cylinder", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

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

            ' Zero or negative radii become this tiny positive value, e.g. -1 gives 4.94E-322.
            Dim radius As Double = Math.Max(_radius, 4.94E-322) ' min allowed radius
            Dim height As Double = _height

            ' Only the magnitude is tested, so a negative length keeps its sign and passes
            ' through. A length of 0 becomes 4.94E-322.
            If Math.Abs(height) < 4.94E-322 Then
                height = 4.94E-322 ' min allowed height
            End If

            Dim circle As New Circle(_plane, radius)
            Dim cyl As New Cylinder(circle, height)

            ' Output 0 is a surface parameter, so the cylinder is converted to a revolution
            ' surface before it is set.
            DA.SetData(0, cyl.ToRevSurface)
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        ''' <summary>
        ''' Saved definitions find this component by this Guid, so it must not change.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{0373008A-80EE-45be-887D-AB5A244AFC29}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_Cylinder
            End Get
        End Property
    End Class

End Namespace
