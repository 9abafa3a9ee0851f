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
''' Fits a rectangular surface of the section plane over the box, slightly enlarged.
''' </summary>
Public Class Component_PlaneThroughBox
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("Box Plane", "PxB", "Fit a rectangular surface through a Box.", "Surface", "Primitive")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddPlaneParameter("Plane", "P", "Section plane", GH_ParamAccess.item)
        pManager.AddBoxParameter("Box", "B", "Box to intersect", GH_ParamAccess.item)
        pManager.AddNumberParameter("Inflate", "I", "Box inflation value", GH_ParamAccess.item, 1.0)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddSurfaceParameter("Surfaces", "S", "Resulting planar surface", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim inflate As Double = 0.0
        Dim plane As Plane = Rhino.Geometry.Plane.Unset
        Dim box As Box = Rhino.Geometry.Box.Unset
        If Not DA.GetData(0, plane) Then Exit Sub
        If Not DA.GetData(1, box) Then Exit Sub
        If Not DA.GetData(2, inflate) Then Exit Sub
        If Not plane.IsValid Then Exit Sub
        If Not RhinoMath.IsValidDouble(inflate) Then Exit Sub
        ' Negative inflation is clamped to zero, so the fitting region is never smaller than the
        ' box.
        inflate = Math.Max(inflate, 0.0)

        ' Working in the box's own frame makes the box axis-aligned, so its bounding box is tight;
        ' a rotated box in world space would get a larger one.
        Dim txtoWG As Transform = Transform.ChangeBasis(Rhino.Geometry.Plane.WorldXY, box.Plane)
        Dim b As Box = box
        b.Transform(txtoWG)
        Dim p As Rhino.Geometry.Plane = plane
        p.Transform(txtoWG)
        Dim bbox As BoundingBox = b.BoundingBox
        ' Inflation grows every side by the amount: a 10-unit box side with inflate 1 becomes 12.
        bbox.Inflate(inflate)

        Dim s As PlaneSurface = Param_Plane.PlaneThroughBox(p, bbox)
        ' If no fit is found, a 2 by 2 square centred on the plane origin is output so the result
        ' is never empty.
        If s Is Nothing Then
            s = New Rhino.Geometry.PlaneSurface(p, New Interval(-1.0, 1.0), New Interval(-1.0, 1.0))
        End If

        ' The reverse change of basis puts the surface back in world space where the box sits.
        Dim WGtoTxt As Transform = Transform.ChangeBasis(box.Plane, Rhino.Geometry.Plane.WorldXY)
        s.Transform(WGtoTxt)
        DA.SetData(0, s)
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_PlaneThroughBox
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{F565FD67-5A98-4b48-9EA9-2E184A9EF0E6}")
        End Get
    End Property
End Class
End Namespace
