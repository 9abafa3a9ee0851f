Imports System

Imports Grasshopper
Imports Grasshopper.Kernel
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Namespace SurfaceComponents.SurfaceComponents
''' <summary>
''' Builds a box aligned to a base plane, with the two points as opposite corners.
''' </summary>
Public Class Component_Box2Points
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("Box 2Pt", "Box", "Create a box defined by two points.", "Surface", "Primitive")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Point A", "A", "First corner", GH_ParamAccess.item)
        pManager.AddPointParameter("Point B", "B", "Second corner", GH_ParamAccess.item)
        ' The WorldXY default gives a world-aligned box when no plane is connected.
        pManager.AddPlaneParameter("Plane", "P", "Base plane", GH_ParamAccess.item, Rhino.Geometry.Plane.WorldXY)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddBoxParameter("Box", "B", "Resulting box", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim pA As Point3d = Point3d.Unset
        Dim uv0 As Point3d, pB As Point3d = Point3d.Unset, uv1 As Point3d
        Dim plane As Plane = Rhino.Geometry.Plane.Unset
        If Not DA.GetData(0, pA) Then Exit Sub
        If Not DA.GetData(1, pB) Then Exit Sub
        If Not DA.GetData(2, plane) Then Exit Sub

        ' An unset or invalid plane or corner stops the solve with no output.
        If Not plane.IsValid Then Exit Sub
        If Not pA.IsValid Then Exit Sub
        If Not pB.IsValid Then Exit Sub
        ' Both corners are expressed in plane coordinates so the box edges follow the plane axes
        ' instead of the world axes.
        plane.RemapToPlaneSpace(pA, uv0)
        plane.RemapToPlaneSpace(pB, uv1)

        ' Min and Max keep each interval increasing whatever order the corners come in; corner X
        ' values 5 and 2 give the interval 2 to 5.
        Dim ix As New Interval(Math.Min(uv0.X, uv1.X), Math.Max(uv0.X, uv1.X))
        Dim iy As New Interval(Math.Min(uv0.Y, uv1.Y), Math.Max(uv0.Y, uv1.Y))
        Dim iz As New Interval(Math.Min(uv0.Z, uv1.Z), Math.Max(uv0.Z, uv1.Z))
        DA.SetData(0, New Box(plane, ix, iy, iz))
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_Box2Pt
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{2A43EF96-8F87-4892-8B94-237A47E8D3CF}")
        End Get
    End Property
End Class
End Namespace
